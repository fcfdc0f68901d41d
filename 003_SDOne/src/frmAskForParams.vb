' Gathers report parameters on an SAP Business One UI form and starts printing of a report file on
' a background thread. Each instance created by the shared load routine goes into a shared
' collection, and the shared ItemEvent routine forwards after-action events to the instance whose
' FormUID matches. Print reads each bound item's value into a hashtable keyed by the parameter
' name that ParamList maps from the item's UniqueID, then hands that table and the report path
' under clsParamGeneraux.CheminRPT to ClsImpressions. LoadValidValues and LoadEtiquettes read
' semicolon-separated lines from a file in the same folder. ForcePrint prints with no form,
' passing only an optional CodeDos parameter.
Imports System.IO
Imports System.Threading
Imports SD_One_Tools

Partial Class frmAskForParams
    Public FormUID As String
    Private ParamList As Hashtable
    Private ParamValidValues As Hashtable
    Private SBOForm As SAPbouiCOM.Form
    Private Shared IXVINOR_ParamForImp As Integer = 0
    ''' <summary>
    ''' Holds every instance created through frmAskForParams_load, so ItemEvent can find the one
    ''' owning a given form UID.
    ''' </summary>
    Private Shared colForms As New Collection


    Public Shared Sub frmAskForParams_load(title As String, rptFile As String, paramFile As String, params As Collection, paramType As Hashtable, Optional ByVal dossier As String = "")
        colForms.Add(New frmAskForParams(title, rptFile, paramFile, params, paramType, dossier))
    End Sub
 
    ''' <summary>
    ''' Before-action events are ignored and pbubbleEvent is never changed. Every stored instance
    ''' with a matching FormUID receives the event.
    ''' </summary>
    Public Shared Sub ItemEvent(pformUID As String, pEvent As SAPbouiCOM.ItemEvent, ByRef pbubbleEvent As Boolean)

        If Not pEvent.BeforeAction Then
            For Each o As frmAskForParams In colForms
                If o.FormUID = pformUID Then
                    o.Print(pEvent)
                End If
            Next
        End If
    End Sub


    Private Function LoadValidValues(ByVal paramFile As String) As Hashtable

        Dim oStream As StreamReader = Nothing 'declare the object variable.
        Dim validValues As New Hashtable

        Try
            Dim CheminDossier As String = clsParamGeneraux.CheminRPT
            ' An empty CheminRPT skips reading and returns an empty table.
            If CheminDossier <> "" Then
                oStream = New StreamReader(CheminDossier & "\" & paramFile, System.Text.Encoding.UTF8)
                Dim tmp As String = oStream.ReadLine()
                While Not tmp Is Nothing
                    If tmp.Contains(";") Then
                        ' Each line is split as key;value;label, and the key is upper-cased. For
                        ' example, " date_deb ; 01 ;Début" gives the key "DATE_DEB" and the value
                        ' "01". A repeated key makes Add throw, which ends reading and keeps the
                        ' entries added so far.
                        validValues.Add(tmp.Split(";"c)(0).Trim.ToUpper(), tmp.Split(";"c)(1).Trim)
                    End If
                    tmp = oStream.ReadLine()
                End While
                oStream.Close()
            End If
        Catch ex As Exception
            ' Close is needed here because the Close after the loop is skipped once an exception
            ' is raised.
            If Not oStream Is Nothing Then oStream.Close()
        End Try

        Return validValues

    End Function

    Private Function LoadEtiquettes(ByVal paramFile As String) As Hashtable

        Dim oStream As StreamReader = Nothing 'declare the object variable.
        Dim Etiquettes As New Hashtable

        Try
            Dim CheminDossier As String = clsParamGeneraux.CheminRPT
            If CheminDossier <> "" Then

                oStream = New StreamReader(CheminDossier & "\" & paramFile, System.Text.Encoding.UTF8)
                Dim tmp As String = oStream.ReadLine()
                While Not tmp Is Nothing
                    If tmp.Contains(";") Then
                        ' This takes the third field, so a line with only one semicolon throws,
                        ' and reading stops at that line.
                        Etiquettes.Add(tmp.Split(";"c)(0).Trim.ToUpper(), tmp.Split(";"c)(2).Trim)
                    End If
                    tmp = oStream.ReadLine()
                End While
                oStream.Close()
            End If
        Catch ex As Exception
            If Not oStream Is Nothing Then oStream.Close()
        End Try

        Return Etiquettes

    End Function

    Private Sub Print(pEvent As SAPbouiCOM.ItemEvent)
        Try
            ' Only a press on the "bImprime" item triggers printing.
            If pEvent.EventType = SAPbouiCOM.BoEventTypes.et_ITEM_PRESSED AndAlso pEvent.ItemUID = "bImprime" Then
                Dim imprm As String
                Dim RptParams As New Hashtable

                Dim SBOBob As SAPbobsCOM.SBObob = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoBridge)

                For Each obj As SAPbouiCOM.Item In SBOForm.Items
                    If ParamList.ContainsKey(obj.UniqueID) Then
                        ' The data type of the item's bound user data source decides how its value
                        ' is read and converted.
                        Select Case SBOForm.DataSources.UserDataSources.Item((obj.Specific.DataBind.Alias)).DataType
                            Case SAPbouiCOM.BoDataType.dt_DATE
                                If CType(obj.Specific, SAPbouiCOM.EditText).String = "" Then
                                    Continue For
                                End If
                                ' Format_StringToDate converts the displayed date string, and the
                                ' first field of the returned result is the value stored.
                                RptParams.Add(ParamList.Item(obj.UniqueID), SBOBob.Format_StringToDate(CType(obj.Specific, SAPbouiCOM.EditText).String).Fields.Item(0).Value)
                            Case SAPbouiCOM.BoDataType.dt_PRICE
                                ' Commas become dots because Val reads only a dot as the decimal
                                ' separator, so "12,5" gives 12.5. A zero amount is treated as
                                ' empty and skipped.
                                If CType(obj.Specific, SAPbouiCOM.EditText).String = "" OrElse Val(CType(obj.Specific, SAPbouiCOM.EditText).Value.Replace(",", ".")) = 0.0 Then
                                    Continue For
                                End If
                                RptParams.Add(ParamList.Item(obj.UniqueID), Val(CType(obj.Specific, SAPbouiCOM.EditText).Value.Replace(",", ".")))
                            Case SAPbouiCOM.BoDataType.dt_LONG_TEXT, SAPbouiCOM.BoDataType.dt_SHORT_TEXT
                                ' A text parameter is read as an edit box, and any other item type
                                ' is read as a combo box's selected value.
                                If obj.Type = SAPbouiCOM.BoFormItemTypes.it_EDIT Then
                                    If CType(obj.Specific, SAPbouiCOM.EditText).String <> "" Then
                                        RptParams.Add(ParamList.Item(obj.UniqueID), CType(obj.Specific, SAPbouiCOM.EditText).Value)
                                    End If
                                Else
                                    If Not CType(obj.Specific, SAPbouiCOM.ComboBox).Selected Is Nothing AndAlso CType(obj.Specific, SAPbouiCOM.ComboBox).Selected.Value <> "" Then
                                        RptParams.Add(ParamList.Item(obj.UniqueID), CType(obj.Specific, SAPbouiCOM.ComboBox).Selected.Value)
                                    End If
                                End If
                        End Select

                    End If
                Next

                imprm = clsParamGeneraux.CheminRPT

                ' Skipped empty parameters make RptParams smaller than ParamList, which prompts
                ' for confirmation; answer 1 ("Oui") prints anyway.
                If imprm <> "" AndAlso (ParamList.Count = RptParams.Count OrElse SBOapp.MessageBox("Attention, tous les paramètres ne sont pas renseigné. l'impression peut ne pas fonctionner. Confirmer?", 1, "Oui", "Non") = 1) Then
                    Dim Imp As New ClsImpressions
                    ' The report file name comes from the form's "RPT" user data source.
                    Imp.Rpt = imprm & "\" & CStr(SBOForm.DataSources.UserDataSources.Item("RPT").ValueEx)
                    Imp.Params = RptParams
                    Dim t As New System.Threading.Thread(AddressOf Imp.Print)

                    ' The apartment state must be set before Start. The form is then closed
                    ' without waiting for the print thread.
                    t.SetApartmentState(Threading.ApartmentState.STA)
                    t.Start()
                    SBOForm.Close()
                End If

            End If
        Catch ex As Exception
            LogError("frmAskForParams.Print", ex)
        End Try
    End Sub

    Private Shared Sub ForcePrint(ByVal pdossier As String, ByVal prptFile As String)


        Try
            Dim imprm As String
            Dim RptParams As New Hashtable

            imprm = clsParamGeneraux.CheminRPT

            If imprm <> "" Then
                ' No parameter is added when no dossier is given, and setAllParams is turned off
                ' for this print.
                If pdossier <> "" Then RptParams.Add("CodeDos", pdossier)

                Dim Imp As New ClsImpressions
                Imp.Rpt = imprm & "\" & prptFile
                Imp.Params = RptParams
                Imp.setAllParams = False
                Dim t As New System.Threading.Thread(AddressOf Imp.Print)
                t.SetApartmentState(Threading.ApartmentState.STA)
                t.Start()

            End If

        Catch ex As Exception
            LogError("frmAskForParams.Print", ex)
        End Try
    End Sub
    
End Class
