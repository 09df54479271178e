' Stand-in for Excel's automation object: there is no Excel and no COM on this machine, so
' CreateObject("Excel.Application") finds this class by its ProgId in send2xls.exe's folder.
' It has only the members that SendToExcel calls, and prints each call it gets to standard output.

<ProgId("Excel.Application")>
Public Class Application
    Public Property Selection As Range
    Public ReadOnly Property Workbooks As New Workbooks(Me)

    Public WriteOnly Property StatusBar As Object
        Set(ByVal value As Object)
            Console.WriteLine("StatusBar = " & value)
        End Set
    End Property

    Public WriteOnly Property Visible As Boolean
        Set(ByVal value As Boolean)
            Console.WriteLine("Visible = " & value)
        End Set
    End Property

    Public WriteOnly Property ScreenUpdating As Boolean
        Set(ByVal value As Boolean)
            Console.WriteLine("ScreenUpdating = " & value)
        End Set
    End Property
End Class

Public Class Workbooks
    Private ReadOnly app As Application

    Public Sub New(ByVal app As Application)
        Me.app = app
    End Sub

    Public Function Add() As Workbook
        Console.WriteLine("Workbooks.Add")
        Return New Workbook(New Worksheet(app))
    End Function
End Class

Public Class Workbook
    Public ReadOnly Property ActiveSheet As Worksheet

    Public Sub New(ByVal sheet As Worksheet)
        ActiveSheet = sheet
    End Sub
End Class

Public Class Worksheet
    Private ReadOnly app As Application
    ''' <summary>The whole sheet, as Excel's Cells.Address(False, False) gives it.</summary>
    Public ReadOnly Property Cells As New Range("1:1048576")

    Public Sub New(ByVal app As Application)
        Me.app = app
    End Sub

    ''' <summary>
    ''' Refuses, as Excel does, a name that is empty, over 31 characters, holds : \ / ? * [ or ], or
    ''' starts or ends with an apostrophe.
    ''' </summary>
    Public WriteOnly Property Name As String
        Set(ByVal value As String)
            If value = "" OrElse value.Length > 31 OrElse value.IndexOfAny(":\/?*[]".ToCharArray()) >= 0 OrElse
                    value.StartsWith("'") OrElse value.EndsWith("'") Then
                Throw New ArgumentException("The sheet name is not allowed: " & value)
            End If
            Console.WriteLine("Name = " & value)
        End Set
    End Property

    ''' <summary>
    ''' Places the clipboard's text from A1, a row a line and a cell a tab, and selects what it filled.
    ''' </summary>
    Public Sub Paste()
        Dim rows = Clipboard.GetText().Split({vbCrLf, vbCr, vbLf}, StringSplitOptions.None)
        Dim columns = 0
        For Each row In rows
            columns = Math.Max(columns, row.Split(vbTab).Length)
        Next
        app.Selection = New Range("A1:" & ColumnName(columns) & rows.Length)
        Console.WriteLine("Paste " & app.Selection.Address)
        For i = 0 To rows.Length - 1
            Console.WriteLine((i + 1) & ": [" & String.Join("] [", rows(i).Split(vbTab)) & "]")
        Next
    End Sub

    Private Shared Function ColumnName(ByVal number As Integer) As String
        Dim name = ""
        Do While number > 0
            number -= 1
            name = ChrW(AscW("A"c) + number Mod 26) & name
            number \= 26
        Loop
        Return name
    End Function
End Class

Public Class Range
    Public ReadOnly Property Address As String

    Public Sub New(ByVal address As String)
        Me.Address = address
    End Sub

    Public WriteOnly Property NumberFormatLocal As String
        Set(ByVal value As String)
            Console.WriteLine("NumberFormatLocal " & Address & " = " & value)
        End Set
    End Property
End Class
