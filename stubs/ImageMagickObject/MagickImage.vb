' Stands in for the ImageMagickObject COM server, which cannot be had outside Windows: CreateObject
' finds this class by its ProgId, and Convert hands its arguments on to ImageMagick's convert command.
Imports System.Runtime.InteropServices
<ProgId("ImageMagickObject.MagickImage.1")>
Public Class MagickImage
    ''' <summary>
    ''' Runs convert with the arguments, each one quoted. Returns the last argument, the file
    ''' written, when convert succeeds, and "" when it fails or cannot be started.
    ''' </summary>
    Public Function Convert(ByVal ParamArray args() As Object) As String
        Dim sArgs As String = ""
        For Each oArg As Object In args
            sArgs &= " """ & CStr(oArg) & """"
        Next
        Try
            Dim p As Process = Process.Start(New ProcessStartInfo("convert", sArgs) With {.UseShellExecute = False})
            p.WaitForExit()
            If p.ExitCode = 0 And args.Length > 0 Then
                Return CStr(args(args.Length - 1))
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function
End Class
