Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Holds a 660 by 450 grid of X and Y values covering x 72.0 to 137.9 and y 10.0 to 54.9 in 0.1
''' steps, and uses it to turn an xMars/yMars point into xWgs/yWgs. The constructor keeps the
''' HttpContext for MapPath and fills the grid from the binary file through LoadBin; LoadText can
''' refill it from the text file, and either one sets InitTable, which Parse needs before it does
''' anything. Parse takes the four grid points around its current estimate through the two-argument
''' GetID and refines the estimate over ten rounds. OpenDB, GetDataFromDB and the three-argument
''' GetID instead read values from the Mars2Wgs table, two grid points per row, with OpenDB run
''' first and CloseDB last.
''' </summary>
Public Class CGPSParse
    Private TableX(297000) As Double
    Private TableY(297000) As Double
    Private InitTable As Boolean = False
    Private m_cx As HttpContext
    Private m_conn As New OleDbConnection           ' DB接続オブジェクト

    Public Sub OpenDB()
        Dim strCn As String = ""

        strCn = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & m_cx.Server.MapPath("data/Mars2Wgs.mdb")
        ' The connection is closed first so its connection string can be replaced; closing a
        ' connection that is already closed does nothing.
        m_conn.Close()
        m_conn.ConnectionString = strCn
        If (m_conn.State = ConnectionState.Closed) Then
            m_conn.Open()
        End If
    End Sub

    Public Sub CloseDB()
        m_conn.Close()
        ' After this the field is Nothing, so this instance cannot open the database again.
        m_conn = Nothing
    End Sub

    ''' <summary>
    ''' Fills x and y from the row holding grid point (I, J) and always returns 0; when no row
    ''' matches, x and y keep the caller's values. OpenDB must have run first.
    ''' </summary>
    Public Function GetDataFromDB(ByVal I As Integer, ByVal J As Integer, ByRef x As Double, ByRef y As Double) As Double
        Dim ID As Integer
        Dim P As Integer
        GetID(I, J, ID, P)

        Dim _sqlcommand As New OleDbCommand()
        _sqlcommand.Connection = m_conn

        _sqlcommand.CommandText = "SELECT * FROM Mars2Wgs WHERE ID=" & ID & ";"
        Dim _sqladapter As New OleDbDataAdapter(_sqlcommand)
        Dim _data As New DataSet
        _sqladapter.Fill(_data)
        If Not _data.Tables.Count = 0 Then
            If _data.Tables(0).Rows.Count > 0 Then
                Dim row As DataRow
                row = _data.Tables(0).Rows(0)

                ' P from GetID picks the pair: columns a and b for an even grid index, c and d for
                ' an odd one.
                If (P = 0) Then
                    x = row("a")
                    y = row("b")
                Else
                    x = row("c")
                    y = row("d")
                End If

            End If
        End If

        _data = Nothing
        _sqladapter = Nothing
        _sqlcommand = Nothing

        Return 0
    End Function

    ''' <summary>
    ''' Packs two grid points per row with 1-based IDs: I 3 and J 1 give 663, so ID 332 and P 1.
    ''' </summary>
    Public Sub GetID(ByVal I As Integer, ByVal J As Integer, ByRef ID As Integer, ByRef P As Integer)
        Dim lval As Integer
        lval = I + 660 * J
        ID = Math.Floor(lval / 2) + 1
        P = lval Mod 2
    End Sub

    ''' <summary>
    ''' Index into TableX and TableY: column 442, row 300 gives 442 + 198000 = 198442.
    ''' </summary>
    Public Function GetID(ByVal I As Integer, ByVal J As Integer) As Integer
        Dim lval As Integer
        lval = I + 660 * J
        Return lval
    End Function

    Public Sub LoadBin()
        ' The file is read as Int32 values through BitConverter, alternately X and Y for each grid
        ' point, each divided by 100000.
        Dim fs As New FileStream(m_cx.Server.MapPath("data/Mars2Wgs.bin"), FileMode.Open, FileAccess.Read)
        Dim size As Integer = 2376000
        Dim ByteVal() As Byte
        ' ReDim gives size + 1 bytes, so the loop bound (2376001 - 1) / 4 - 1 is 593999, exactly
        ' the 594000 values read.
        ReDim ByteVal(size)

        fs.Read(ByteVal, 0, size)
        fs.Close()
        fs = Nothing
        Dim I As Integer = 0
        Dim c As Integer = 0
        For I = 0 To (ByteVal.Length - 1) / 4 - 1
            c = BitConverter.ToInt32(ByteVal, I * 4)
            If (I Mod 2) = 0 Then
                TableX(I / 2) = c / 100000.0
            Else
                TableY((I - 1) / 2) = c / 100000.0
            End If
        Next

        InitTable = True
    End Sub

    Public Sub LoadText()
        Dim fs As New StreamReader(m_cx.Server.MapPath("data/Mars2Wgs.txt"))
        Dim sContent As String = fs.ReadToEnd()
        ' Each run of digits is one value, taken alternately as X and Y, the same order as
        ' LoadBin.
        Dim pattern As String = "(\d+)"

        Dim mt As Match = Regex.Match(sContent, pattern)
        Dim I As Integer = 0
        While (mt.Success)
            If (I Mod 2) = 0 Then
                TableX(I / 2) = Convert.ToDouble(mt.Value) / 100000.0
            Else
                TableY((I - 1) / 2) = Convert.ToDouble(mt.Value) / 100000.0
            End If

            I = I + 1
            mt = mt.NextMatch()
        End While

        InitTable = True
        fs.Close()
        fs = Nothing
    End Sub

    Public Sub Parse(ByVal xMars As Double, ByVal yMars As Double, ByRef xWgs As Double, ByRef yWgs As Double)
        ' Without a loaded table, the sub returns without setting xWgs and yWgs.
        If Not InitTable Then
            Exit Sub
        End If

        Dim dValueX As Double
        Dim dValueY As Double
        Dim nI As Integer
        Dim nJ As Integer
        Dim J As Integer

        Dim ave_a00 As Double
        Dim ave_a10 As Double
        Dim ave_a11 As Double
        Dim ave_a01 As Double
        Dim ave_b00 As Double
        Dim ave_b10 As Double
        Dim ave_b11 As Double
        Dim ave_b01 As Double
        Dim ave_k As Double
        Dim ave_p As Double
        Dim x As Double = xMars
        Dim y As Double = yMars

        ' Output starts as the input, so leaving the grid area in any round returns the point
        ' unchanged.
        xWgs = x
        yWgs = y

        ' Because dValueX adds back x before the halving, each round sets the estimate to the
        ' average of the input point and the table value interpolated at the previous estimate.
        For J = 0 To 9
            If (x < 72.0 Or x > 137.9 Or y < 10.0 Or y > 54.9) Then
                Exit Sub
            End If

            ' The cell below and left of the point; the grid's last column and row (x 137.9, y 54.9)
            ' are reached from the cell before them, with a weight of 1.
            nI = Math.Min(Math.Floor((x - 72.0) * 10), 658)
            nJ = Math.Min(Math.Floor((y - 10.0) * 10), 448)
            ave_a00 = TableX(GetID(nI, nJ))
            ave_b00 = TableY(GetID(nI, nJ))

            ave_a10 = TableX(GetID(nI + 1, nJ))
            ave_b10 = TableY(GetID(nI + 1, nJ))

            ave_a11 = TableX(GetID(nI + 1, nJ + 1))
            ave_b11 = TableY(GetID(nI + 1, nJ + 1))

            ave_a01 = TableX(GetID(nI, nJ + 1))
            ave_b01 = TableY(GetID(nI, nJ + 1))

            ' Fractions of the way across the cell, from 0 to 1: x 116.25 gives nI 442 and ave_k
            ' about 0.5.
            ave_k = (x - 72.0 - 0.1 * nI) * 10
            ave_p = (y - 10.0 - 0.1 * nJ) * 10

            ' Bilinear blend of the four corners, minus the current estimate.
            dValueX = (1 - ave_k) * (1 - ave_p) * ave_a00 + ave_k * (1 - ave_p) * ave_a10 + ave_k * ave_p * ave_a11 + (1 - ave_k) * ave_p * ave_a01 - x
            dValueY = (1 - ave_k) * (1 - ave_p) * ave_b00 + ave_k * (1 - ave_p) * ave_b10 + ave_k * ave_p * ave_b11 + (1 - ave_k) * ave_p * ave_b01 - y

            x = (x + xMars + dValueX) / 2
            y = (y + yMars + dValueY) / 2
        Next

        xWgs = x
        yWgs = y
    End Sub

    Public Sub New(ByVal cx As HttpContext)
        m_cx = cx
        LoadBin()
    End Sub

End Class
