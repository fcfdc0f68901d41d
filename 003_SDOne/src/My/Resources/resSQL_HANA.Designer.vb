Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>Strongly typed access to the strings of resSQL_HANA.resx.</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module resSQL_HANA

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SD_One.resSQL_HANA", GetType(resSQL_HANA).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property CreateFuncAssAchPJ() As String
            Get
                Return ResourceManager.GetString("CreateFuncAssAchPJ", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateFuncAssValidationCmd_MsgRestrictions() As String
            Get
                Return ResourceManager.GetString("CreateFuncAssValidationCmd_MsgRestrictions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateFuncFretsForVentilation() As String
            Get
                Return ResourceManager.GetString("CreateFuncFretsForVentilation", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateFuncReqTimeLine() As String
            Get
                Return ResourceManager.GetString("CreateFuncReqTimeLine", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateFuncValConso() As String
            Get
                Return ResourceManager.GetString("CreateFuncValConso", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateIndexIXVINOR_SD1_ListeDocs() As String
            Get
                Return ResourceManager.GetString("CreateIndexIXVINOR_SD1_ListeDocs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateProcIXVINOR_SD1_spPrepareListeDocDossier() As String
            Get
                Return ResourceManager.GetString("CreateProcIXVINOR_SD1_spPrepareListeDocDossier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateProcOPT1_SD1_spInitVentilationFret() As String
            Get
                Return ResourceManager.GetString("CreateProcOPT1_SD1_spInitVentilationFret", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateProcOPT1_SD1_spPrepareVentilationFret() As String
            Get
                Return ResourceManager.GetString("CreateProcOPT1_SD1_spPrepareVentilationFret", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateProcOPT1_SD1_spTransactionNotification() As String
            Get
                Return ResourceManager.GetString("CreateProcOPT1_SD1_spTransactionNotification", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateProcPostUpdateClient() As String
            Get
                Return ResourceManager.GetString("CreateProcPostUpdateClient", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateProcSDONEMarge() As String
            Get
                Return ResourceManager.GetString("CreateProcSDONEMarge", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTableIXVINOR_SD1_ListeDocs() As String
            Get
                Return ResourceManager.GetString("CreateTableIXVINOR_SD1_ListeDocs", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTableSDONEMarge() As String
            Get
                Return ResourceManager.GetString("CreateTableSDONEMarge", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTableSDOne_VentilationFret() As String
            Get
                Return ResourceManager.GetString("CreateTableSDOne_VentilationFret", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTableSDOne_VentilationFret_PK() As String
            Get
                Return ResourceManager.GetString("CreateTableSDOne_VentilationFret_PK", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTempTableIXVINOR_TMP_MARGE() As String
            Get
                Return ResourceManager.GetString("CreateTempTableIXVINOR_TMP_MARGE", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateViewListeDocDossier() As String
            Get
                Return ResourceManager.GetString("CreateViewListeDocDossier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateViewListeTachesDossiers() As String
            Get
                Return ResourceManager.GetString("CreateViewListeTachesDossiers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_LoadRecherche_DossierLigne() As String
            Get
                Return ResourceManager.GetString("FMS_LoadRecherche_DossierLigne", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_LoadRecherche_ListeDossier_OHEMOUSR() As String
            Get
                Return ResourceManager.GetString("FMS_LoadRecherche_ListeDossier_OHEMOUSR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_LoadRecherche_ListeDossier_OUSR() As String
            Get
                Return ResourceManager.GetString("FMS_LoadRecherche_ListeDossier_OUSR", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_RechercheDossier() As String
            Get
                Return ResourceManager.GetString("FMS_RechercheDossier", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_RechercheDossiersEnCoursPourUtilisateur() As String
            Get
                Return ResourceManager.GetString("FMS_RechercheDossiersEnCoursPourUtilisateur", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_RechercheDossiersTemps() As String
            Get
                Return ResourceManager.GetString("FMS_RechercheDossiersTemps", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_Recherche_DocumentACA() As String
            Get
                Return ResourceManager.GetString("FMS_Recherche_DocumentACA", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_Recherche_LigneDocumentACA() As String
            Get
                Return ResourceManager.GetString("FMS_Recherche_LigneDocumentACA", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property FMS_Recherche_TacheDossierCommande() As String
            Get
                Return ResourceManager.GetString("FMS_Recherche_TacheDossierCommande", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QrySAP_ListeDossiers() As String
            Get
                Return ResourceManager.GetString("QrySAP_ListeDossiers", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QrySAP_ListeTaches() As String
            Get
                Return ResourceManager.GetString("QrySAP_ListeTaches", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QrySAP_TachesEnRetard() As String
            Get
                Return ResourceManager.GetString("QrySAP_TachesEnRetard", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Req_AsssistantActivites_GR2() As String
            Get
                Return ResourceManager.GetString("Req_AsssistantActivites_GR2", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
