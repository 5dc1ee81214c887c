Option Strict On
Option Explicit On


Partial Public Class menu

End Class
