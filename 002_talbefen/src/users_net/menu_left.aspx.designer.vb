Option Strict On
Option Explicit On


Partial Public Class menu_left
End Class
