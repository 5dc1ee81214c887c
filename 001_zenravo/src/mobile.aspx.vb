Imports System.Data.OleDb

Public Class mobile
    Inherits System.Web.UI.Page
    Private m_db As inc_map_dbconn
    Private m_conn As OleDbConnection

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        m_db = New inc_map_dbconn(Me.Context)
        m_conn = m_db.GetDB(True)

        Dim cmd As New OleDbCommand
        cmd.Connection = m_conn
        ' GROUP BY on mobile yields each distinct mobile value once.
        cmd.CommandText = "SELECT mobile from gpslist GROUP BY mobile;"

        Dim da As New OleDbDataAdapter(cmd)
        Dim ds As New DataSet
        da.Fill(ds)

        If ds.Tables.Count > 0 Then
            If ds.Tables(0).Rows.Count > 0 Then
                For Each l As Object In ds.Tables(0).Rows
                    ' Convert.ToString turns DBNull into an empty string, and HtmlEncode makes
                    ' each value display as text, one per line through the br tag.
                    Me.lb_info.Text += Server.HtmlEncode(Convert.ToString(l("mobile"))) & "<br />"
                Next l
            End If
        End If
        ' The connection is closed only after the DataSet is filled, since Fill reads through it.
        m_db.Close()

        cmd = Nothing
        ds = Nothing
        da = Nothing
    End Sub

End Class
