' Data access helpers of the add-on (imported by frmDossier.12).
Module modDAO_Tools
End Module
