''' <summary>
''' Program entry point: with no arguments it shows a usage message; otherwise it passes each
''' argument naming an existing file to SendToExcel and silently skips the rest.
''' </summary>
Public Class Form1

    Public Sub New()
        InitializeComponent()
    End Sub

    <STAThread()> _
    Public Shared Sub Main(ByVal CmdArgs() As String)
        Dim fname As String
        If CmdArgs.Length = 0 Then
            MsgBox("テキストファイルをアイコンにドロップして下さい。" & vbCr & "Excelで文字列書式付で開きます。", vbInformation Or vbOKOnly)
            Exit Sub
        End If
        For Each fname In CmdArgs
            If IO.File.Exists(fname) Then
                SendToExcel(filename:=fname)
            End If
        Next
    End Sub

End Class
