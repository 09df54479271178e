' Opens a delimited text file in Excel as a new worksheet whose cells keep the text exactly as
' written. SendToExcel attaches to a running Excel or starts one, then calls SetClipboard.
' SetClipboard reads the raw bytes, uses GetDelimiter to pick the separator, uses ReplaceDelimiter
' to turn it into tabs, trims the trailing line breaks with RedimByteArray, and puts the Shift_JIS
' text on the clipboard. SendToExcel then pastes that text into a text-formatted sheet.
' GetDelimiter and ReplaceDelimiter track quoted cells with the same state machine, so a separator
' inside quotes is neither counted nor replaced.
Imports System.IO
Imports System.Text
Imports System.Windows.Forms

Module send2xls
#Region "定数、列挙子"
    ''' <summary>
    ''' 定数：Excelクラス名
    ''' </summary>
    Private Const constExcelClassName As String = "Excel.Application"

    ''' <summary>
    ''' 定数：開いているファイルの文字コードセット
    ''' </summary>
    Private Const constFileEncoding As String = "Shift_JIS"

    ''' <summary>
    ''' 定数：文字列型書式指定子
    ''' </summary>
    Private Const constNumberFormatLocalString As String = "@"

    ''' <summary>
    ''' 定数：標準書式指定子
    ''' </summary>
    Private Const constNumberFormatLocalGeneral As String = "G/標準"

    ''' <summary>
    ''' 定数：メッセージテキスト
    ''' </summary>
    ''' <remarks>先頭の空白は意図的</remarks>
    Private Const constOpeningMessage As String = " を開いています"

    ''' <summary>
    ''' 列挙子：文字列からバイト配列
    ''' </summary>
    Public Enum ConstByte As Byte
        ''' <summary>
        ''' These are the ASCII codes matched against the raw file bytes. In Shift_JIS the second
        ''' byte of a two-byte character is never below 0x40, so such characters cannot produce
        ''' these bytes.
        ''' </summary>
        Comma = &H2C
        Colon = &H3A
        SemiColon = &H3B
        Tab = &H9
        CR = &HD
        LF = &HA
        DoubleQuotation = &H22
        SingleQuotation = &H27
    End Enum
#End Region
#Region "拡張メソッド"

    Public Sub SendToExcel(ByVal filename As String)
        Dim blankSheet As Object = Nothing
        Dim ExcelApp As Object

        Try
            ' GetObject attaches to an Excel that is already running; only if that fails is a new
            ' instance created.
            ExcelApp = GetObject(Nothing, constExcelClassName)
        Catch
            Try
                ExcelApp = CreateObject(constExcelClassName)
            Catch ex As Exception
                MsgBox(ex.Message)
                Exit Sub
            End Try
        End Try

        ' Anything thrown from here on, including file-read errors in SetClipboard, still reaches
        ' the Finally, which restores the status bar and screen updating and releases the COM
        ' references.
        Try
            'おまじない
            ExcelApp.StatusBar = filename + constOpeningMessage
            ExcelApp.Visible = True
            ExcelApp.ScreenUpdating = False

            SetClipboard(filename)
            blankSheet = ExcelApp.Workbooks.Add.ActiveSheet
            ' Excel refuses a sheet name over 31 characters, with : \ / ? * [ or ], or with an
            ' apostrophe at either end, so the name is cut and each such character becomes "_".
            blankSheet.Name = Regex.Replace(Left(Path.GetFileName(filename), 31), "[:\\/?*\[\]]|^'|'$", "_")
            ' The cells are formatted as text before the paste so that values such as 007 or 1-2
            ' are kept as typed. The whole sheet is then reset to the general format, and text
            ' format is reapplied only to the selection, which after Paste is the pasted block.
            blankSheet.Cells.NumberFormatLocal = constNumberFormatLocalString
            blankSheet.Paste
            blankSheet.Cells.NumberFormatLocal = constNumberFormatLocalGeneral
            ExcelApp.Selection.NumberFormatLocal = constNumberFormatLocalString
        Finally
            'おまじない
            ExcelApp.StatusBar = False
            ExcelApp.ScreenUpdating = True

            If blankSheet IsNot Nothing Then Runtime.InteropServices.Marshal.ReleaseComObject(blankSheet)
            Runtime.InteropServices.Marshal.ReleaseComObject(ExcelApp)
            blankSheet = Nothing
            ExcelApp = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' The result starts at 0, which is enough because the delimiter counts are never negative.
    ''' </summary>
    Private Function Max(ByVal ParamArray vals() As Integer) As Integer
        Dim ret As Integer
        For Each val As Integer In vals
            If val > ret Then ret = val
        Next
        Return ret
    End Function

    Private Function GetDelimiter(ByVal ba() As Byte) As Byte
        Dim hasElement = True   'セル要素の有無
        Dim noQuoted = True     '非引用符
        Dim semicolon As Integer
        Dim comma As Integer
        Dim colon As Integer
        Dim tab As Integer

        ' Only the first 1000 bytes are sampled, and an empty array skips the loop entirely.
        For i As Integer = 0 To IIf(ba.Length < 1000, ba.Length - 1, 999)
            Select Case ba(i)
                'セル判定用
                Case ConstByte.Comma
                    If noQuoted Then
                        comma += 1
                        hasElement = True
                    End If
                Case ConstByte.Colon
                    If noQuoted Then
                        colon += 1
                        hasElement = True
                    End If
                Case ConstByte.SemiColon
                    If noQuoted Then
                        semicolon += 1
                        hasElement = True
                    End If
                Case ConstByte.Tab
                    If noQuoted Then
                        tab += 1
                        hasElement = True
                    End If
                Case ConstByte.CR, ConstByte.LF
                    If noQuoted Then
                        hasElement = True
                    End If
                Case ConstByte.DoubleQuotation
                    ' A double quote at the start of a cell opens a quoted run, and any inside one
                    ' flips it; a doubled quote flips out and back in, so the cell stays quoted. A
                    ' double quote in the middle of an unquoted cell, such as 5", is plain text.
                    If hasElement Or Not noQuoted Then
                        noQuoted = Not noQuoted
                        hasElement = noQuoted
                    End If
                Case Else
                    hasElement = False
            End Select
        Next
        ' Ties go to the first matching case, in the order comma, colon, semicolon, tab. With 3
        ' commas and 3 tabs the result is Comma, and when every count is 0 the Case comma branch
        ' also wins.
        Select Case Max(comma, colon, semicolon, tab)
            Case comma
                Return ConstByte.Comma
            Case colon
                Return ConstByte.Colon
            Case semicolon
                Return ConstByte.SemiColon
            Case tab
                Return ConstByte.Tab
            Case Else
                Return ConstByte.Comma
        End Select
    End Function

    ''' <summary>
    ''' The array is changed in place. For example, with ";" as the delimiter, a;"b;c";d becomes
    ''' a&lt;TAB&gt;"b;c"&lt;TAB&gt;d, and the quotes are kept.
    ''' </summary>
    Private Sub ReplaceDelimiter(ByRef ba() As Byte, ByVal delimiter As Byte)
        Dim hasElement = True   'セル要素の有無
        Dim noQuoted = True     '非引用符

        For i As Long = 0 To ba.Length - 1
            Select Case ba(i)
                'セル判定用
                Case delimiter
                    If noQuoted Then
                        ba(i) = ConstByte.Tab
                        hasElement = True
                    End If
                Case ConstByte.CR, ConstByte.LF
                    If noQuoted Then
                        hasElement = True
                    End If
                Case ConstByte.DoubleQuotation
                    If hasElement Or Not noQuoted Then
                        noQuoted = Not noQuoted
                        hasElement = noQuoted
                    End If
                Case Else
                    hasElement = False
            End Select
        Next
    End Sub

    ''' <summary>
    ''' The array is cut just after the last byte that is not a tab, CR or LF. ByRef is needed
    ''' because ReDim replaces the array. An empty array, or one made only of such bytes, is left
    ''' unchanged.
    ''' </summary>
    Private Sub RedimByteArray(ByRef ba() As Byte)
        For i As Integer = ba.Length - 1 To 0 Step -1
            Select Case ba(i)
                Case ConstByte.Tab, ConstByte.LF, ConstByte.CR
                Case Else
                    ReDim Preserve ba(i)
                    Exit For
            End Select
        Next
    End Sub

    Private Sub SetClipboard(ByVal filename As String)
        Dim ba() As Byte
        Dim delimiter As Byte

        Dim sr As New StreamReader(filename)
        ' The array is sized from the stream length and filled in one Read. An empty file gives a
        ' zero-length array.
        ReDim ba(sr.BaseStream.Length - 1)
        Try
            sr.BaseStream.Read(ba, 0, sr.BaseStream.Length)
            sr.Close()
        Finally
            sr = Nothing
        End Try

        delimiter = GetDelimiter(ba)
        Try
            ' Tab-delimited data needs no rewrite.
            If delimiter <> ConstByte.Tab Then ReplaceDelimiter(ba, delimiter)
            RedimByteArray(ba)
        Finally
            ' The clipboard is set even if the rewrite fails. The False argument means the data is
            ' not kept on the clipboard after this process exits.
            Clipboard.SetDataObject(Encoding.GetEncoding(constFileEncoding).GetString(ba), False)
        End Try
    End Sub
    
#End Region

End Module
