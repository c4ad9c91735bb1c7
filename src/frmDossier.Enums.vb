Option Strict Off
Option Explicit On

Imports IXVINOR_ClassLib
Imports IXVINOR_SBOClass
Imports IXVINOR_SBOClass.Document
Imports SD_One.Document_Localization_New.DocumentLocalStruct
Imports SD_One.DocumentStructures
Imports SD_One.DocumentData
Imports SD_One.Tools
Imports IXVINOR_Waiter

Partial Public Class frmDossier

    ''' <summary>
    ''' An unassigned variable of this type holds 0, which is All rather than None.
    ''' </summary>
    Private Enum en_ModeAppyCodeDossierHeader2Lines
        All = 0
        None = 1
        WithoutCodeOnly = 2
    End Enum

End Class
