' Stand-in for the Scripting.FileSystemObject component (COM, not on Mono): the file checks and text reading the sites call.
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Scripting

    <ProgId("Scripting.FileSystemObject")>
    Public Class FileSystemObject
        Public Function FileExists(ByVal path As String) As Boolean
            Return File.Exists(path)
        End Function

        ''' <summary>iomode 1 reads; create makes a missing file empty first.</summary>
        Public Function OpenTextFile(ByVal path As String, Optional ByVal iomode As Integer = 1, Optional ByVal create As Boolean = False) As TextStream
            If create AndAlso Not File.Exists(path) Then File.WriteAllText(path, "")
            Return New TextStream(New StreamReader(path))
        End Function
    End Class

    Public Class TextStream
        Private ReadOnly m_reader As StreamReader

        Public Sub New(ByVal reader As StreamReader)
            m_reader = reader
        End Sub

        Public ReadOnly Property AtEndOfStream As Boolean
            Get
                Return m_reader.Peek() < 0
            End Get
        End Property

        Public Function ReadLine() As String
            Return m_reader.ReadLine()
        End Function

        Public Sub Close()
            m_reader.Close()
        End Sub
    End Class

End Namespace
