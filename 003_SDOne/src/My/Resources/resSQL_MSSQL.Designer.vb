Option Strict On
Option Explicit On

Namespace My.Resources

    '''<summary>Strongly typed access to the strings of resSQL_MSSQL.resx.</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module resSQL_MSSQL

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("SD_One.resSQL_MSSQL", GetType(resSQL_MSSQL).Assembly)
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

        Friend ReadOnly Property CreateIndexSDOne_VentilationFret_ObjType() As String
            Get
                Return ResourceManager.GetString("CreateIndexSDOne_VentilationFret_ObjType", resourceCulture)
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

        Friend ReadOnly Property CreateTableSDONEMarge() As String
            Get
                Return ResourceManager.GetString("CreateTableSDONEMarge", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property CreateTableSDOne_VentilationFret_Params() As String
            Get
                Return ResourceManager.GetString("CreateTableSDOne_VentilationFret_Params", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property QrySAP_TachesEnRetard() As String
            Get
                Return ResourceManager.GetString("QrySAP_TachesEnRetard", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
