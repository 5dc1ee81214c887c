Option Strict On
Option Explicit On


Partial Public Class manage
End Class
