' Declares the frm_ApplInfos form class, adding no members or handlers.
Option Strict On
Option Explicit On 
Public Class frm_ApplInfos

End Class
