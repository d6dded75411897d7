Namespace dortaTor
    Public NotInheritable Class Kernel32
        <System.Runtime.InteropServices.DllImport("kernel32.dll", CharSet:=System.Runtime.InteropServices.CharSet.Unicode, SetLastError:=True)>
        Public Shared Function SetDllDirectory(ByVal lpPathName As String) As Boolean
        End Function
    End Class
End Namespace
