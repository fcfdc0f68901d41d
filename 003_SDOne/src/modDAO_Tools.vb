' Data access helpers of the add-on (imported by frmDossier.OpenAttachment.vb).
Module modDAO_Tools
End Module
