' Adds to frmDossier a private enum whose three modes are numbered 0 to 2.
Option Strict Off
Option Explicit On

Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports IXVINOR_Waiter

Partial Public Class frmDossier

    ''' <summary>
    ''' Explicit values keep each mode's number fixed even if members are reordered.
    ''' </summary>
    Private Enum en_ModeApplyCodeDossierHeader2Lines
        All = 0
        None = 1
        WithoutCodeOnly = 2
    End Enum

End Class
