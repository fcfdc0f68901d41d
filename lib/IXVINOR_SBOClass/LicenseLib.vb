Imports System.IO

''' <summary>
''' Licence of the add-on: the key is kept in the company database (user table IXVINOR_LICENCE, field U_LicKey) and
''' checked by the maker's licence server, which also gives the licensed options.
''' </summary>
Public Class LicenseLib
    Public Const FormTypeLicence As String = "IXVINOR_Licence"
    Private Const LicTable As String = "IXVINOR_LICENCE"
    Private Shared _options As String = ""

    Public Enum en_StorageType
        Database
    End Enum

    Public Enum enLicenseStatut
        OK
        Absente
        Refusee
    End Enum

    ''' <summary>Option codes of the licence (e.g. "ASS_PJ_ACH;..."); "" without a valid licence.</summary>
    Public Shared ReadOnly Property Options As String
        Get
            Return _options
        End Get
    End Property

    ''' <summary>Creates the storage of the licence; sets pModif when the metadata changed.</summary>
    Public Shared Sub CheckInstall(ByRef pModif As Boolean)
        Dim comp As SAPbobsCOM.Company = SBOTools.SBOcomp
        If Not SBOTools.UDTExists(LicTable) Then
            Dim t As SAPbobsCOM.UserTablesMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            t.TableName = LicTable
            t.TableDescription = "Licences"
            t.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            If t.Add() <> 0 Then Throw New Exception("Licence : " & comp.GetLastErrorDescription())
            pModif = True
        End If
        If Not SBOTools.UDFExists(LicTable, "LicKey") Then
            Dim f As SAPbobsCOM.UserFieldsMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            f.TableName = LicTable
            f.Name = "LicKey"
            f.Description = "Clé de licence"
            f.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            If f.Add() <> 0 Then Throw New Exception("Licence : " & comp.GetLastErrorDescription())
            pModif = True
        End If
    End Sub

    Private Shared Function StoredKey() As String
        If Not SBOTools.UDTExists(LicTable) Then Return ""
        Return CStr(If(SBOTools.Scalar("SELECT ""U_LicKey"" FROM ""@" & LicTable & """ WHERE ""Code"" = ?", "1"), ""))
    End Function

    ''' <summary>Asks the licence server about the stored key; Options is filled only when it answers OK.</summary>
    Public Shared Function CheckLicense(ByVal pStorage As en_StorageType) As enLicenseStatut
        _options = ""
        Dim key As String = StoredKey()
        If key = "" Then Return enLicenseStatut.Absente
        Dim opt As String = ""
        If Not LicenceServer.Validate(key, SBOTools.SBOcomp.CompanyName, opt) Then Return enLicenseStatut.Refusee
        _options = opt
        Return enLicenseStatut.OK
    End Function

    ''' <summary>Opens the licence form (form type IXVINOR_Licence), where a key can be entered.</summary>
    Public Shared Sub ShowFrmLicense()
        If SBOTools.FormExists(FormTypeLicence) Then
            SBOTools.SBOforms.Item(FormTypeLicence).Select()
            Exit Sub
        End If
        Dim xml As XmlDocument = SBOTools.LoadAndCleanSRF(Path.Combine(Path.GetDirectoryName(GetType(LicenseLib).Assembly.Location), "frmLicence.srf"))
        xml.SelectSingleNode("/Application/forms/action/form/@uid").Value = FormTypeLicence
        SBOTools.SBOapp.LoadBatchActions(xml.InnerXml)
        Dim f As SAPbouiCOM.Form = SBOTools.SBOforms.Item(FormTypeLicence)
        f.Items.Item("lSoc").Specific.Caption = "Société : " & SBOTools.SBOcomp.CompanyName
        f.Items.Item("lMsg").Specific.Caption = If(StoredKey() = "", "Aucune licence n'est installée.", "La licence installée a été refusée.")
    End Sub

    ''' <summary>Events of the licence form: "bValid" sends the key entered to the licence server and keeps it only if accepted.</summary>
    Public Shared Sub FrmLicense_ItemEvent(ByVal pFormUID As String, ByRef pEvent As SAPbouiCOM.ItemEvent, ByRef pBubbleEvent As Boolean)
        If pEvent.BeforeAction OrElse pEvent.EventType <> SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED OrElse pEvent.ItemUID <> "bValid" Then Exit Sub
        Dim f As SAPbouiCOM.Form = SBOTools.SBOforms.Item(pFormUID)
        Dim key As String = f.DataSources.UserDataSources.Item("LicKey").ValueEx.Trim
        If key = "" Then
            SBOTools.SetStatusBarMessage("Saisissez une clé de licence.", SAPbouiCOM.BoMessageTime.bmt_Short, True)
            Exit Sub
        End If
        Dim opt As String = ""
        If Not LicenceServer.Validate(key, SBOTools.SBOcomp.CompanyName, opt) Then
            f.Items.Item("lMsg").Specific.Caption = "Clé refusée par le serveur de licences."
            SBOTools.SetStatusBarMessage("Clé de licence refusée par le serveur de licences.", SAPbouiCOM.BoMessageTime.bmt_Medium, True)
            Exit Sub
        End If
        Dim found As Boolean = SBOTools.Scalar("SELECT ""Code"" FROM ""@" & LicTable & """ WHERE ""Code"" = ?", "1") IsNot Nothing
        SBOTools.Query(If(found, "UPDATE ""@" & LicTable & """ SET ""U_LicKey"" = ? WHERE ""Code"" = ?", "INSERT INTO ""@" & LicTable & """ (""U_LicKey"", ""Code"", ""Name"") VALUES (?, ?, '1')"), key, "1")
        _options = opt
        f.Close()
    End Sub
End Class
