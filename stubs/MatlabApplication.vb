' Stand-in for MATLAB's automation server, which can't be had here. It writes each command that it
' receives on a line of standard output and answers "", as MATLAB does when a command ran.
<Runtime.InteropServices.ProgId("Matlab.Application")>
Public Class MatlabApplication
    Public Function Execute(ByVal sCommand As String) As String
        Console.WriteLine(sCommand)
        Execute = ""
    End Function
End Class
