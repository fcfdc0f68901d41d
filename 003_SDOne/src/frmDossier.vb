' Opens the dossier form on a background thread, either to create a dossier from a sales order or
' to show an existing one, and reacts to the selection dialog's events. Load stores the dossier
' code, creation flag, order entry and dossier type on a new instance, then runs that instance's
' LoadInThread on the one shared thread T. A call to Load while T is still alive is dropped. Open
' forms are tracked in the shared ColForms table by form UID, and both selection handlers check it
' before acting.
Imports System.Threading
Imports SAPbouiCOM
Imports SAPbobsCOM

Imports IXVINOR_SBOClass.frmSelect
Imports IXVINOR_ClassLib
Imports IXVINOR_CrystalInterface.SAPOEM.CrystalView
Imports IXVINOR_Waiter.MessageWaiter
Imports IXVINOR_SBOClass

Partial Public Class frmDossier
    Dim CodeDossier As String = Nothing
    ''' <summary>
    ''' Stays "N" unless Load is asked to create a dossier and receives an order entry, which sets
    ''' it to "Y".
    ''' </summary>
    Dim modeCreation As String = "N"
    Dim docEntryCommande As String = Nothing
    Dim typeDossierCmd As String = Nothing

    Private FormUid As String
    Private SboForm As SAPbouiCOM.Form
    Private SboFormItems As SAPbouiCOM.Items
    Private SboUserDataSources As SAPbouiCOM.UserDataSources

    Dim ZeGridMarge As SAPbouiCOM.Grid
    Dim ZeGridDoc As SAPbouiCOM.Grid
    Dim ZeGridFrais As SAPbouiCOM.Grid
    Dim ZeGridTemp As SAPbouiCOM.Grid
    Dim ZeGridTache As SAPbouiCOM.Grid

    Shared IXVINOR_Dossiers As Integer = 0
    Shared IXVINOR_Sel As Integer = 0
    ''' <summary>
    ''' Each entry joins an item identifier and a label with a colon, for example tNewDos and Code
    ''' Dossier.
    ''' </summary>
    Shared Champ_Obligatoires() As String = {"tNewDos:Code Dossier", _
                                             "cTypeDoss:Type Dossier", _
                                             "tCodeCli:Code client", _
                                             "cService:Service", _
                                             "tDebDos:Date de début", _
                                             "cStatDos:Statut", _
                                             "cOwner:Responsable", _
                                             "cComercial:Commercial", _
                                             "tLibDos:Libellé"}

    Dim HasGenZuAdded As Boolean = False

    Shared ExpandedTask As Boolean = False

    Private Shared ReadOnly Property DefaultFolder() As String
        Get
            ' Finds the default folder of the current user's department, with the user name passed
            ' through Objets.StrClean before it is placed in the SQL.
            Dim FolderCode As String = SBOTools.GetSelect("Select OUDP.""U_IXVINOR_DefFolder"" from OUDP inner join OUSR on OUDP.""Code"" = OUSR.""Department"" where OUSR.""USER_CODE"" = '" & Objets.StrClean(SBOcomp.UserName, False) & "'")
            ' Any result other than "-1" is used as is; otherwise the folder falls back to "1".
            If Not FolderCode = "-1" Then Return FolderCode
            Return "1"
        End Get
    End Property

    Private Shared WithEvents FrmSelect As IXVINOR_SBOClass.frmSelect

    Private Shared Sub FrmSelect_SelectComplete_Continue(ByVal ParentFormUid As String, Colselected As Collection) Handles FrmSelect.SelectComplete_Continue
        ' Opens a second form only when the parent is registered and exactly one row was chosen;
        ' it calls LoadInThread directly, without going through T.
        If ColForms.ContainsKey(ParentFormUid) AndAlso Colselected.Count = 1 Then
            Dim frm As New frmDossier
            frm.CodeDossier = Colselected.Item(1).ToString
            frm.LoadInThread()
        End If
    End Sub

    Private Shared Sub FrmSelect_SelectCompleted(ByVal ParentFormUid As String, Colselected As Collection) Handles FrmSelect.SelectCompleted
        ' Reuses the parent form instead of opening a new one, so the form must still exist in the
        ' UI as well as in ColForms.
        If ColForms.ContainsKey(ParentFormUid) AndAlso SBOTools.FormExists(ParentFormUid) Then
            If Colselected.Count = 1 Then
                CType(ColForms(ParentFormUid), frmDossier).SboForm.Select()
                CType(ColForms(ParentFormUid), frmDossier).LoadDossier(Colselected.Item(1).ToString, False)
            End If
        End If
    End Sub

    Shared ColForms As New Hashtable

    Shared T As Thread = Nothing
    Public Overloads Shared Sub Load(Optional ByVal pCodeDossier As String = Nothing, Optional ByVal creation As Boolean = False, Optional DocEntryCmd As String = Nothing, Optional TypeDosCmd As String = Nothing)
        Dim p As New frmDossier
        p.CodeDossier = pCodeDossier

        If creation Then
            If DocEntryCmd <> "" And DocEntryCmd <> Nothing Then
                p.modeCreation = "Y"
                p.docEntryCommande = DocEntryCmd
                ' A missing dossier type stops creation with a status-bar message before any
                ' thread starts.
                If TypeDosCmd <> "" Then
                    p.typeDossierCmd = TypeDosCmd
                Else
                    SBOTools.SetStatusBarMessage("La ZU SD-One 'Type de dossier' dans la commande n'est pas renseigné", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                    Exit Sub
                End If

                ' If T is still running, creation is skipped silently, while the other branch
                ' exits explicitly.
                If T Is Nothing OrElse Not T.IsAlive Then
                    T = New Thread(AddressOf p.LoadInThread)
                    T.Start()
                End If
            Else
                SBOTools.SetStatusBarMessage("Impossible de créer la dossier car la commande n'est pas créer.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
                Exit Sub
            End If
        Else
            If T Is Nothing OrElse Not T.IsAlive Then
                T = New Thread(AddressOf p.LoadInThread)
                T.Start()
            Else
                Exit Sub
            End If
        End If

    End Sub

End Class
