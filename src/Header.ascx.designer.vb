Option Strict On
Option Explicit On

Partial Public Class Header
End Class
