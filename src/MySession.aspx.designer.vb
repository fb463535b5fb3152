Option Strict On
Option Explicit On


Partial Public Class MySession

End Class
