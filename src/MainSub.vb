' Builds thumbnails for the items listed in the info file named by the first argument, optionally
' logging results to the file named by the second. Main parses each line into five quoted fields
' and sends WIN items to the native RSWinThumb library and BMP items to ImageMagick through
' ImgConv. For each item it appends a Success or Fail line, then a summary line.
Imports System.IO
Imports System.Threading.Thread
Module MainSub
    Private Declare Function RSGetWinThumbPNG Lib "RSWinThumb" (ByVal sInputFileName As String, ByVal sOutputFileName As String, ByVal nSize As Int64) As Boolean
    ''' <summary>
    ''' Late-binds the ImageMagick COM object; "-thumbnail NxN" fits the image inside an N by N box,
    ''' and a non-empty reply counts as success, while any exception returns False.
    ''' </summary>
    Public Function ImgConv(ByVal sSrcFile As String, ByVal sDesFile As String, ByVal nSize As Int64) As Boolean
        Dim sResult As String
        Dim MagickImage
        Try
            MagickImage = CreateObject("ImageMagickObject.MagickImage.1")
            sResult = MagickImage.convert(sSrcFile, "-thumbnail", nSize & "x" & nSize, sDesFile)
            MagickImage = Nothing
            Return sResult <> ""
        Catch ex As Exception
            MagickImage = Nothing

            Return False
        End Try
    End Function
    Sub Main(ByVal args() As String)
        If args.Length <= 0 Then
            Exit Sub
        End If
        Dim sInfoFileName As String
        Dim sOutFileName As String = ""
        Dim nFail As Integer
        Dim nSuccess As Integer
        sInfoFileName = args(0)
        If args.Length > 1 Then
            sOutFileName = args(1)
        End If
        If Not IO.File.Exists(sInfoFileName) Then
            Exit Sub
        End If
        Dim lsInfo As New ArrayList
        If Not FileToArr(sInfoFileName, lsInfo) Then
            Exit Sub
        End If
        ' Empties the output file first, so each item's line can be appended as soon as that item
        ' is processed.
        If sOutFileName <> "" Then
            StrToFile(sOutFileName, "")
        End If
        Dim sOutText As String = ""
        Dim sConvResult As String
        For Each sInfo As String In lsInfo
            Dim aParam As String()
            Dim bConv As Boolean
            Dim sType As String
            Dim sSrc As String
            Dim sThumbFile As String
            Dim nThumbSize As Int64
            Dim sID As String
            ' The fields are type, source, thumbnail file, size and ID;
            ' "BMP","a.jpg","a.png","128","" gives size 128 and an empty ID, which then falls back
            ' to the source path.
            aParam = MatchRegex(sInfo, "\""(.*)\"".*\""(.*)\"".*\""(.*)\"".*\""(.*)\"".*\""(.*)\""", 5)
            sType = UCase(aParam(0))
            sSrc = aParam(1)
            sThumbFile = aParam(2)
            nThumbSize = aParam(3)
            sID = aParam(4)
            If Len(sID) = 0 Then
                sID = sSrc
            End If
            bConv = False
            Select Case sType
                Case "WIN"
                    Try
                        bConv = RSGetWinThumbPNG(sSrc, sThumbFile, nThumbSize)
                    Catch ex As Exception

                    End Try
                Case "BMP"
                    bConv = ImgConv(sSrc, sThumbFile, nThumbSize)
                Case Else
                    bConv = False
            End Select
            sOutText = String.Format("""{0}"",""{1}""", sID, _
            IIf(bConv, "Success", "Fail")) & vbCrLf
            If sOutFileName <> "" Then
                StrToFile(sOutFileName, sOutText, True)
            End If
            If bConv Then
                nSuccess += 1
            Else
                nFail += 1
            End If
        Next
        ' With 3 successes and 1 failure the summary reads "0","3 Success, 1 Fail, 0 error",
        ' written without a trailing line break.
        sConvResult = String.Format("""{0}"",""{1} Success, {2} Fail, 0 error""", 0, nSuccess, nFail)
        If sOutFileName <> "" Then
            StrToFile(sOutFileName, sConvResult, True)
        End If
    End Sub

End Module
