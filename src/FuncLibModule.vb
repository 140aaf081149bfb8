' Shared helpers for the program: INI reads and writes through the Windows ANSI profile API,
' loading a file's lines into an ArrayList, writing or appending a string to a file, building a
' DataTable from comma-separated lines, filling text boxes from file and folder dialogs, adding a
' trailing backslash to a path, and extracting capture groups from a regex match. FileToArr is the
' common reader that ReadDataTableFromCSV builds on.
Imports System
Imports System.Runtime.InteropServices.Marshal
Imports System.Windows.Forms
Imports System.Data
Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Environment
Module FuncLibModule
#Region "INI"
    Private Declare Function GetPrivateProfileString Lib "kernel32" _
    Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, ByVal lpDefault As String, _
    ByVal lpReturnedString As String, ByVal nSize As Integer, _
    ByVal lpFileName As String) As Integer
    Private Declare Function WritePrivateProfileString Lib "kernel32" _
    Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, _
    ByVal lpKeyName As String, ByVal lpString As String, _
    ByVal lpFileName As String) As Integer
    Public Function GetINI(ByVal Section As String, _
    ByVal KeyName As String, ByVal lpDefault As String, ByVal FileName As String) As String
        Dim ReturnStr As String
        ReturnStr = ""
        ReturnStr = LSet(ReturnStr, 256)
        GetPrivateProfileString(Section, KeyName, lpDefault, ReturnStr, _
        Len(ReturnStr), FileName)
        ' The API writes the value followed by a null character, so the text before the first null
        ' is the value and the padding after it is dropped.
        GetINI = Left(ReturnStr, InStr(ReturnStr, Chr(0)) - 1)
    End Function
    '#############################################
    Public Function WriteINI(ByVal Section As String, ByVal KeyName As String, ByVal lpString As String, ByVal FileName As String) As Long
        WriteINI = WritePrivateProfileString(Section, KeyName, lpString, FileName)
    End Function
#End Region
#Region "FILE SUPPORT"

    ''' <summary>
    ''' Appends each line to arrList without clearing it first; returns False if the file is missing
    ''' or reading throws, and any lines added before an exception stay in the list.
    ''' </summary>
    Public Function FileToArr(ByVal sFileName As String, ByRef arrList As ArrayList) As Boolean
        Try
            If Not File.Exists(sFileName) Then
                Return False
            End If
            Dim fs As StreamReader = File.OpenText(sFileName)
            Dim sLine As String = fs.ReadLine
            Do Until sLine Is Nothing
                arrList.Add(sLine)
                sLine = fs.ReadLine
            Loop
            fs.Close()
            fs = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    Public Function StrToFile(ByVal sFileName As String, ByVal sText As String, Optional ByVal bAppend As Boolean = False) As Boolean
        Try
            ' With bAppend False the file is created or overwritten, with True the text goes to
            ' its end; either way it is written in the system's default encoding.
            Dim fs As New StreamWriter(sFileName, bAppend, System.Text.Encoding.Default)
            fs.Write(sText)
            fs.Flush()
            fs.Close()
            fs = Nothing
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The first line of the file names the columns; if the file cannot be read, dt is left
    ''' unchanged.
    ''' </summary>
    Public Sub ReadDataTableFromCSV(ByRef dt As DataTable, ByVal sFileName As String)
        Dim lsText As New ArrayList
        If Not FileToArr(sFileName, lsText) Then
            Exit Sub
        End If
        dt.Reset()
        Dim i As Integer
        For Each sLine As String In lsText
            Dim aField() As String = Split(sLine, ",")
            If dt.Columns.Count = 0 Then
                For i = 0 To aField.Length - 1
                    dt.Columns.Add(aField(i))
                Next
            Else
                Dim dr As DataRow = dt.NewRow
                ' Fields past the header's last column have no column and are dropped.
                For i = 0 To Math.Min(aField.Length, dt.Columns.Count) - 1
                    dr(i) = aField(i)
                Next
                dt.Rows.Add(dr)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Returns the index of the first element equal to sText, or -1 when none matches or the list
    ''' is empty.
    ''' </summary>
    Public Function GetTextIdxInArray(ByVal sText As String, ByRef aArr As ArrayList) As Integer
        For i As Integer = 0 To aArr.Count - 1
            If aArr(i) = sText Then
                Return i
            End If
        Next
        Return -1
    End Function
#End Region
#Region "FOLDER DIALOG"
    Public Sub SelectFolder(ByRef tb As TextBox, ByRef dlg As FolderBrowserDialog)
        ' Only an OK result changes the text box, so a cancelled dialog keeps the previous text.
        If dlg.ShowDialog = DialogResult.OK Then
            tb.Text = dlg.SelectedPath
        End If
    End Sub
#End Region
#Region "File DIALOG"
    Public Sub OpenFile(ByRef tb As TextBox, ByVal sExt As String, ByRef dlg As OpenFileDialog)
        dlg.Filter = sExt
        If dlg.ShowDialog = DialogResult.OK Then
            tb.Text = dlg.FileName
        End If
    End Sub
#End Region
#Region "PATH"
    ''' <summary>
    ''' "C:\temp" becomes "C:\temp\", a path already ending in a backslash is returned as is, and an
    ''' empty string becomes "\".
    ''' </summary>
    Public Function GetCompletePath(ByVal sPath As String) As String
        GetCompletePath = sPath
        If Not Microsoft.VisualBasic.Right(sPath, 1) = "\" Then
            GetCompletePath = sPath & "\"
        End If
    End Function

#End Region
#Region "REGEX"
    ''' <summary>
    ''' Returns exactly nGroupCount strings taken from capture groups 1 onward; if the text is
    ''' empty, the match fails or the group count differs, every element stays Nothing.
    ''' </summary>
    Public Function MatchRegex(ByVal sText As String, ByVal sRule As String, ByVal nGroupCount As Integer) As String()
        Dim re As New System.Text.RegularExpressions.Regex(sRule)
        Dim sResult() As String = New String(nGroupCount - 1) {}
        If String.IsNullOrEmpty(sText) Then
            Return sResult
        End If
        Dim oMatch As System.Text.RegularExpressions.Match
        oMatch = re.Match(sText)
        ' Groups.Count includes group 0 for the whole match, so a pattern with five capture groups
        ' passes when nGroupCount is 5.
        If oMatch.Success And oMatch.Groups.Count = nGroupCount + 1 Then
            For i As Integer = 0 To sResult.Length - 1
                sResult(i) = oMatch.Groups(i + 1).ToString
            Next
        End If
        Return sResult
    End Function
#End Region
End Module
