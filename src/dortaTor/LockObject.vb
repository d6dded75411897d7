Namespace dortaTor
Public Class LockObject
End Class
End Namespace
