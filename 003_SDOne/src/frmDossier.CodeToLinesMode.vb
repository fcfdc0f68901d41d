' Declares a private three-value enumeration inside frmDossier, numbered All 0, None 1 and
' WithoutCodeOnly 2.
Imports SAPbobsCOM
Imports SAPbouiCOM
Imports SD_One.modGlobalVariables
Imports SD_One.modSDOne


Partial Public Class frmDossier
    Private Enum en_ModeAppyCodeDossierHeader2Lines
        All = 0
        None = 1
        WithoutCodeOnly = 2
    End Enum
End Class
