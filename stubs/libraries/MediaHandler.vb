' Stand-in for the MediaHandler video conversion library: it hands the work on to ffmpeg (Debian's
' ffmpeg on PATH when the configured FFMPEGPath does not exist) and reports its exit code as ErrorCode.

Public Class MediaHandler
    Public FFMPEGPath, InputPath, OutputPath, FileName, OutputFileName As String
    Public Video_Bitrate, Audio_Bitrate, Audio_SamplingRate, Width, Height As Integer

    Public Function Encode_FLV() As VideoInfo
        Dim info As New VideoInfo
        Dim exe As String = If(File.Exists(FFMPEGPath), FFMPEGPath, "ffmpeg")
        Dim args As String = String.Format("-y -i ""{0}"" -b:v {1}k -b:a {2}k -ar {3} -s {4}x{5} -f flv ""{6}""",
            Path.Combine(InputPath, FileName), Video_Bitrate, Audio_Bitrate, Audio_SamplingRate, Width, Height, Path.Combine(OutputPath, OutputFileName))
        Try
            Using p As Process = Process.Start(New ProcessStartInfo(exe, args) With {.UseShellExecute = False, .RedirectStandardError = True})
                info.ErrorMessage = p.StandardError.ReadToEnd()
                p.WaitForExit()
                info.ErrorCode = p.ExitCode
            End Using
        Catch ex As Exception
            info.ErrorCode = 1
            info.ErrorMessage = ex.Message
        End Try
        Return info
    End Function
End Class

Public Class VideoInfo
    Public ErrorCode As Integer
    Public ErrorMessage As String = ""
End Class
