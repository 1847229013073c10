' Stand-in for Windows' StrConv Chinese conversion (Traditional <-> Simplified), which throws
' PlatformNotSupportedException off Windows. Compiled into DLLSQL only off Windows; it hands the
' text to Debian's opencc command (package opencc) over standard input/output in UTF-8.
Partial Public Class clsSQL
    Private Shared Function StrConv(ByVal str As String, ByVal Conversion As VbStrConv, ByVal LocaleID As Integer) As String
        Dim psi As New System.Diagnostics.ProcessStartInfo("opencc", "-c " & If(Conversion = VbStrConv.SimplifiedChinese, "t2s.json", "s2t.json"))
        psi.UseShellExecute = False
        psi.RedirectStandardInput = True
        psi.RedirectStandardOutput = True
        psi.StandardInputEncoding = New System.Text.UTF8Encoding(False)
        psi.StandardOutputEncoding = New System.Text.UTF8Encoding(False)
        Using p As System.Diagnostics.Process = System.Diagnostics.Process.Start(psi)
            p.StandardInput.Write(str)
            p.StandardInput.Close()
            Dim sResult As String = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return sResult
        End Using
    End Function
End Class
