' Loads lookup data from SAP Business One and routes form data events. LoadService fills a
' department combo and an employee combo on a form and preselects the signed-in user's employee.
' The nested classes read single records or whole lookup tables, returning dictionaries, fields or
' collections. Queries go through a DI API recordset, SBOTools.GetSelect for single values, or
' QueryToDataTable on the shared ADOcnSBO connection. On servers other than SQL Server 2005/2008,
' PrepareStatement_PrepareListDocDossier must register "PrepareListeDoc" before
' Exec_PrepareListDocDossier runs.
Option Explicit On

Imports SAPbouiCOM, SAPbobsCOM, ADODB
Imports IXVINOR_ClassLib
Imports IXVINOR_ClassLib.Objets, IXVINOR_ClassLib.ADOTools
Imports IXVINOR_SBOClass.SBOTools, IXVINOR_CrystalTools.CrystalTools
Imports DataTable = System.Data.DataTable

Partial Module modSDOne


    ''' <summary>
    ''' Fills the Service combo with departments: only the user's own department when
    ''' OUSR.U_IXVINOR_AllDossier is "N", otherwise every OUDP row. It fills the Respons combo with
    ''' employees, then selects the current user's employee. If the user has no OUSR row, the
    ''' recordset is still at EoF, so no departments are added.
    ''' </summary>
    Public Sub LoadService(ByVal pformUID As String, ByVal Service As String, ByVal Respons As String)
        Dim oCombo As SAPbouiCOM.ComboBox
        Dim DtNow As DateTime
        DtNow = Now
        Dim oRecordSet As SAPbobsCOM.Recordset
        oRecordSet = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
        oRecordSet.DoQuery("select ""U_IXVINOR_AllDossier"", ""Department"" from OUSR where ""USER_CODE""='" & StrClean(SBOcomp.UserName) & "'")

        If Not oRecordSet.EoF Then
            ' Any value other than "N", including an empty one, gives the full department list.
            If oRecordSet.Fields.Item("U_IXVINOR_AllDossier").Value.ToString = "N" Then
                oRecordSet.DoQuery("select ""Code"", ""Name"" from OUDP where ""Code""='" & StrClean(oRecordSet.Fields.Item("Department").Value.ToString) & "'")
            Else
                oRecordSet.DoQuery("select ""Code"", ""Name"" from OUDP")
            End If

        End If

        ' DisplayDesc makes the combo show the department name while its value stays the code.
        SBOforms.Item(pformUID).Items.Item(Service).DisplayDesc = True
        oCombo = SBOforms.Item(pformUID).Items.Item(Service).Specific
        ' Existing entries are kept, so a second call on the same form adds no duplicates. The
        ' query above still runs on every call.
        If oCombo.ValidValues.Count = 0 Then
            While Not oRecordSet.EoF
                oCombo.ValidValues.Add(oRecordSet.Fields.Item(0).Value.ToString, oRecordSet.Fields.Item(1).Value.ToString)
                oRecordSet.MoveNext()
            End While

        End If
        ' With a single department, its code is written to the user data source bound to the
        ' combo, which makes it the selected value. The combo must be bound to a user data source
        ' for this to work.
        If oCombo.ValidValues.Count = 1 Then
            SBOforms.Item(pformUID).DataSources.UserDataSources.Item(oCombo.DataBind.Alias).ValueEx = oCombo.ValidValues.Item(0).Value.ToString
        End If

        oCombo = SBOforms.Item(pformUID).Items.Item(Respons).Specific
        If oCombo.ValidValues.Count = 0 Then
            ' Employee descriptions are the first name and the upper-cased last name. For example,
            ' "ab" and "cd" give "ab CD".
            oRecordSet.DoQuery("select ""empID"", ""firstName"",""lastName"" from OHEM")
            While Not oRecordSet.EoF
                oCombo.ValidValues.Add(oRecordSet.Fields.Item(0).Value.ToString, oRecordSet.Fields.Item(1).Value.ToString & " " & oRecordSet.Fields.Item(2).Value.ToString.ToUpper)
                oRecordSet.MoveNext()
            End While
        End If

        ' Finds the employee linked to the signed-in user by joining OHEM.userId to OUSR.USERID.
        oRecordSet.DoQuery("select ""empID"" from OHEM inner Join OUSR on OUSR.""USERID""=OHEM.""userId"" where OUSR.""USER_CODE""='" & StrClean(SBOcomp.UserName) & "'")

        ' Nothing is selected when the user has no linked employee. The empID is passed with
        ' psk_ByValue, so it is matched against the values, not read as a position in the list.
        If Not oRecordSet.EoF Then
            oCombo.SelectExclusive(oRecordSet.Fields.Item(0).Value.ToString, BoSearchKey.psk_ByValue)
        End If

    End Sub

    ''' <summary>
    ''' After-action events go only to frmAssistantFacturation and return early. Before-action load
    ''' events first set up the jump menu. Every before-action event then reaches
    ''' frmAssistantActivites.
    ''' </summary>
    Private Sub SBOapp_FormDataEvent(ByRef BusinessObjectInfo As SAPbouiCOM.BusinessObjectInfo, ByRef BubbleEvent As Boolean) Handles SBOapp.FormDataEvent

        If BusinessObjectInfo.BeforeAction = False Then
            frmAssistantFacturation.formDataEvent(BusinessObjectInfo.FormUID, BusinessObjectInfo, BubbleEvent)
            Exit Sub
        End If
        If BusinessObjectInfo.EventType = BoEventTypes.et_FORM_DATA_LOAD Or BusinessObjectInfo.EventType = BoEventTypes.et_FORM_LOAD Then
            Dim oXMLdoc As System.Xml.XmlDocument
            Dim sDocEntry As String = ""
            Try
                oXMLdoc = New System.Xml.XmlDocument
                ' ObjectKey is an XML string; for example,
                ' <DocumentParams><DocEntry>12</DocEntry></DocumentParams> gives "12". Any parse
                ' failure or missing node is swallowed, and InitMenuSaut then receives "".
                oXMLdoc.InnerXml = BusinessObjectInfo.ObjectKey
                sDocEntry = oXMLdoc.SelectSingleNode("//DocumentParams//DocEntry").InnerText
            Catch ex As Exception
            End Try
            Call InitMenuSaut(BusinessObjectInfo.FormUID, sDocEntry)


        End If

        frmAssistantActivites.formDataEvent(BusinessObjectInfo.FormUID, BusinessObjectInfo, BubbleEvent)

    End Sub

    ''' <summary>
    ''' Looks up the internal key of a saved query by category name and query name. OQCN gives the
    ''' category and OUQR gives the query.
    ''' </summary>
    Public Function GetInternalKeyQuery(ByVal pCategoryName As String, ByVal pQueryName As String) As String
        Return SBOTools.GetSelect("SELECT ""IntrnalKey"" FROM OUQR T0 INNER JOIN OQCN T1 ON T0.""QCategory"" = T1.""CategoryId"" WHERE T1.""CatName"" = '" & StrClean(pCategoryName) & "' AND T0.""QName"" = '" & StrClean(pQueryName) & "'")
    End Function

    ''' <summary>
    ''' Clears the combo before adding entries, so repeated calls replace the list instead of
    ''' appending to it. ExpandType is set only when the company version number is at least 882000.
    ''' </summary>
    Public Sub OCLSToComboBoxWithType(ByRef pComboBox As SAPbouiCOM.ComboBox, ByVal pType As String)
        If SBOcomp.Version >= CDbl("882000") Then
            pComboBox.ExpandType = BoExpandType.et_ValueDescription
        End If
        ClearComboBox(pComboBox)
        ' CLng makes pType numeric and formats it with the invariant culture. A non-numeric type
        ' throws before the query runs.
        Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT ""Code"", ""Name"" FROM OCLS WHERE ""Type"" = " & CLng(pType).ToString(System.Globalization.CultureInfo.InvariantCulture), "")
        For Each DR As DataRow In lDT.Rows
            pComboBox.ValidValues.Add(DR("Code").ToString, DR("Name").ToString)
        Next
    End Sub

    ''' <summary>
    ''' Returns the OCLS code as an Integer boxed in Object, because no return type is declared. A
    ''' name that is not found gives 0.
    ''' </summary>
    Public Function GetOCLSCodeWithName(ByVal pName As String)
        Dim lValue As String = SBOTools.GetSelect("SELECT ""Code"" FROM OCLS WHERE ""Name"" = '" & StrClean(pName) & "'")
        If lValue = "" Then lValue = "0"
        Return CInt(lValue)
    End Function

    ''' <summary>
    ''' Returns the query unchanged when SBOTools.IsB1HVersion is true. Otherwise each enabled
    ''' plain-text replacement is applied. For example, "SELECT 'A' || 'B' FROM DUMMY" with the
    ''' third flag set becomes "SELECT 'A' + 'B' ". Replace is case-sensitive and also changes
    ''' matches inside string literals.
    ''' </summary>
    Public Function TransformReqForCompatibiliy(pReq As String, Optional pReplaceDoublePipeToPlus As Boolean = True, Optional pReplaceNCLOBToNTEXT As Boolean = False, Optional ByVal pReplaceFROMDUMMYToNothing As Boolean = False) As String
        TransformReqForCompatibiliy = pReq
        If SBOTools.IsB1HVersion Then Exit Function
        If pReplaceDoublePipeToPlus Then TransformReqForCompatibiliy = TransformReqForCompatibiliy.Replace("||", "+")
        If pReplaceNCLOBToNTEXT Then TransformReqForCompatibiliy = TransformReqForCompatibiliy.Replace("NCLOB", "NTEXT")
        If pReplaceFROMDUMMYToNothing Then TransformReqForCompatibiliy = TransformReqForCompatibiliy.Replace("FROM DUMMY", "")
    End Function

    ''' <summary>
    ''' Registers the stored-procedure call under the name "PrepareListeDoc" with one parameter
    ''' slot. It uses CALL syntax when SBOTools.IsB1HVersion is true and EXEC syntax otherwise.
    ''' </summary>
    Public Sub PrepareStatement_PrepareListDocDossier()
        Dim lParamsType As New Collection
        lParamsType.Add(0)
        If SBOTools.IsB1HVersion Then
            ADOTools.Statement.Add("PrepareListeDoc", "CALL ""IXVINOR_SD1_spPrepareListeDocDossier""(?)", ADOcnSBO, lParamsType, 60).Prepare()
        Else
            ADOTools.Statement.Add("PrepareListeDoc", "EXEC ""IXVINOR_SD1_spPrepareListeDocDossier"" ?", ADOcnSBO, lParamsType, 60).Prepare()
        End If
    End Sub

    Public Sub Exec_PrepareListDocDossier(pDossier As String)
        ' This branch tests DbServerType, not IsB1HVersion. Every server except the two SQL Server
        ' types uses the registered statement, so PrepareStatement_PrepareListDocDossier must have
        ' run first on those servers.
        If SBOcomp.DbServerType <> BoDataServerTypes.dst_MSSQL2008 AndAlso SBOcomp.DbServerType <> BoDataServerTypes.dst_MSSQL2005 Then
            Dim lStatement As ADOTools.Statement = ADOTools.Statement.PreparedStatement("PrepareListeDoc")
            lStatement.SetParams(0, pDossier)
            lStatement.ExecuteNonQuery()
        Else
            ' On SQL Server 2005/2008 no prepared statement is needed. The dossier is escaped with
            ' StrClean and inlined into the EXEC text.
            ADOcnSBO.Execute("EXEC ""IXVINOR_SD1_spPrepareListeDocDossier"" '" & StrClean(pDossier) & "'")
        End If
    End Sub

    ''' <summary>
    ''' Holds a user-defined field's type, mandatory flag and default values, read from CUFD for one
    ''' table and alias.
    ''' </summary>
    Public Class clsCUFD
        Public TypeID As String
        Public NotNull As Boolean
        Public Dflt As String
        Public DfltDate As Date

        Public Sub New(pTableName As String, pAliasID As String)
            Dim lDT As DataTable
            ' Throws when the field is not defined for the table. A NULL Dflt or DfltDate (no
            ' default) gives "" or no date.
            lDT = QueryToDataTable(ADOcnSBO, "SELECT ""TypeID"", ""NotNull"", ""Dflt"", ""DfltDate"" FROM CUFD WHERE ""AliasID"" = '" & StrClean(pAliasID) & "' AND ""TableID"" = '" & StrClean(pTableName) & "'", "")
            If lDT.Rows.Count = 0 Then Throw New Exception("La ZU " & pAliasID & " n'a pas été trouvé pour la table " & pTableName)
            TypeID = lDT.Rows(0)("TypeID")
            ' Only "Y" counts as mandatory; any other value gives False.
            NotNull = (lDT.Rows(0)("NotNull") = "Y")
            Dflt = lDT.Rows(0)("Dflt").ToString
            If Not IsDBNull(lDT.Rows(0)("DfltDate")) Then DfltDate = lDT.Rows(0)("DfltDate")
        End Sub


    End Class

    ''' <summary>
    ''' Holds the field type and date of one valid value of a user-defined field, found by table,
    ''' alias and value. The constructor throws when that value is not defined.
    ''' </summary>
    Public Class clsUFD1
        Public TypeID As String
        Public FldDate As Date

        Sub New(pTableName As String, pAliasID As String, pFldValue As String)
            Dim lDT As DataTable
            lDT = QueryToDataTable(ADOcnSBO, "SELECT T0.""TypeID"", T1.""FldDate"" FROM CUFD T0 INNER JOIN UFD1 T1 ON T0.""FieldID"" = T1.""FieldID"" WHERE ""AliasID"" = '" & StrClean(pAliasID) & "' AND T0.""TableID"" = '" & StrClean(pTableName) & "' AND T1.""FldValue"" = '" & StrClean(pFldValue) & "'", "")
            If lDT.Rows.Count = 0 Then Throw New Exception("La ValidValue " & pFldValue & " pour la ZU " & pAliasID & " n'a pas été trouvé pour la table " & pTableName)
            TypeID = lDT.Rows(0)("TypeID")
            ' FldDate keeps its default Date value when the column is NULL.
            If Not IsDBNull(lDT.Rows(0)("FldDate")) Then FldDate = lDT.Rows(0)("FldDate")
        End Sub

        ''' <summary>
        ''' Maps each valid value of the field to its description by joining UFD1 to CUFD on table
        ''' and field ID. Dictionary.Add throws if the same FldValue appears twice.
        ''' </summary>
        Public Shared Function FieldValues(pTableName As String, pAliasID As String) As Dictionary(Of String, String)
            Dim lSelect As String = "SELECT ""lZU"".""FldValue"", ""lZU"".""Descr"" FROM CUFD ZU INNER JOIN UFD1 ""lZU"" ON ""lZU"".""TableID"" = ZU.""TableID"" AND ZU.""TableID"" = '" & StrClean(pTableName) & "' AND ZU.""AliasID"" = '" & StrClean(pAliasID) & "' AND ""lZU"".""FieldID"" = ZU.""FieldID"""
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, lSelect, "")
            FieldValues = New Dictionary(Of String, String)
            For Each lDR As DataRow In lDT.Rows
                FieldValues.Add(lDR("FldValue"), lDR("Descr"))
            Next
        End Function

    End Class

    Public Class clsPerson
        Public FirstName As String
        Public LastName As String

        Public Sub New()
            FirstName = ""
            LastName = ""
        End Sub
        Public Sub New(ByVal pFirstName As String, ByVal pLastName As String)
            FirstName = pFirstName
            LastName = pLastName
        End Sub

    End Class

    ''' <summary>
    ''' Reads employee data from OHEM, keyed either by linked user ID or by employee ID.
    ''' </summary>
    Public Class clsOHEM

        ''' <summary>
        ''' Keys are the linked user IDs as text, and values hold the employee's first and last
        ''' names. COALESCE maps a NULL userId to -1, so employees without a user are left out.
        ''' pForTempsOnly further keeps only rows with U_IXVINOR_ForTemps = 'Y'.
        ''' </summary>
        Public Shared Function UsersID(Optional pForTempsOnly As Boolean = False) As Dictionary(Of String, clsPerson)
            Dim lSelect As String = "SELECT CAST(""userID"" AS VARCHAR(4)) AS ""userID"", ""lastName"", ""firstName"" FROM OHEM WHERE COALESCE(""userId"", -1) <> -1"
            If pForTempsOnly Then lSelect &= " AND ""U_IXVINOR_ForTemps"" = 'Y'"
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, lSelect, "")

            UsersID = New Dictionary(Of String, clsPerson)

            For Each lDR As DataRow In lDT.Rows
                UsersID.Add(lDR("userID"), New clsPerson(lDR("firstName"), lDR("lastName")))
            Next

        End Function

        ''' <summary>
        ''' Returns the full OHEM row for the employee ID, or Nothing when no row matches.
        ''' </summary>
        Public Shared Function GetEmployeeDataRow(pEmpID As Integer) As DataRow
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT * FROM OHEM WHERE ""empID"" = " & pEmpID.ToString, "")
            If lDT.Rows.Count = 0 Then Return Nothing
            Return lDT.Rows(0)
        End Function

        ''' <summary>
        ''' Returns the employee's U_IXVINOR_Taux parsed with xVal. An empty result becomes "0", so
        ''' it gives 0.
        ''' </summary>
        Public Shared Function GetTaux(pUserID As Integer) As Double
            Dim lValue As String = SBOTools.GetSelect("SELECT ""U_IXVINOR_Taux"" FROM OHEM WHERE ""userId"" = " & pUserID.ToString)
            If lValue = "" Then lValue = "0"
            Return xVal(lValue)
        End Function

        ''' <summary>
        ''' When no employee has this user ID, the person is still returned with both names empty.
        ''' </summary>
        Public Shared Function GetPerson(pUserID As Integer) As clsPerson
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT ""firstName"", ""lastName"" FROM OHEM WHERE ""userId"" = " & pUserID.ToString, "")
            GetPerson = New clsPerson()
            If lDT.Rows.Count > 0 Then
                GetPerson.FirstName = lDT.Rows(0)("firstName")
                GetPerson.LastName = lDT.Rows(0)("lastName")
            End If
        End Function

    End Class

    Public Class clsOCLT

        ''' <summary>
        ''' Maps each OCLT code to its name.
        ''' </summary>
        Public Shared Function ActivityTypes() As Dictionary(Of String, String)
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT ""Code"", ""Name"" FROM OCLT", "")
            ActivityTypes = New Dictionary(Of String, String)
            For Each lDR As DataRow In lDT.Rows
                ActivityTypes.Add(lDR("Code"), lDR("Name"))
            Next
        End Function

    End Class

    Public Class clsOCLO

        Public Shared Function MeetingLocations() As Dictionary(Of String, String)
            ' Code is cast to text in SQL, so the dictionary keys are strings.
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT CAST(""Code"" AS VARCHAR(10)) AS ""Code"", ""Name"" FROM OCLO", "")
            MeetingLocations = New Dictionary(Of String, String)
            For Each lDR As DataRow In lDT.Rows
                MeetingLocations.Add(lDR("Code"), lDR("Name"))
            Next
        End Function

    End Class

    Public Class clsDocs

        ''' <summary>
        ''' The header table name is "O" plus pTableName, so "INV" reads OINV. DocNum goes through
        ''' CLng and throws if not numeric. No match gives -1.
        ''' </summary>
        Public Shared Function GetDocEntry(pTableName As String, DocNum As String) As Integer
            Dim lValue As String = SBOTools.GetSelect("SELECT ""DocEntry"" FROM O" & pTableName & " WHERE ""DocNum"" = " & CLng(DocNum).ToString(System.Globalization.CultureInfo.InvariantCulture))
            If lValue = "" Then lValue = "-1"
            Return CInt(lValue)
        End Function

        ''' <summary>
        ''' pTableName is used as given, without the "O" prefix that GetDocEntry adds.
        ''' </summary>
        Public Shared Function GetCardCode(pTableName As String, pDocEntry As Integer) As String
            Return SBOTools.GetSelect("SELECT ""CardCode"" FROM " & pTableName & " WHERE ""DocEntry"" = '" & pDocEntry.ToString & "'")
        End Function

        ''' <summary>
        ''' Joins the lines table (pTableName &amp; "1") to the header (O &amp; pTableName); for
        ''' example, "INV" gives INV1 and OINV. GROUP BY returns one row for each distinct DocEntry,
        ''' dossier and line status found on the document's lines.
        ''' </summary>
        Public Shared Function GetLinesDocEntryDossierStatus(pTableName As String, pDocNum As Integer, pSeries As Integer) As DataTable
            Return QueryToDataTable(ADOcnSBO, "SELECT T1.""DocEntry"", T1.""U_IXVINOR_Dossier"", T1.""LineStatus"" FROM " & pTableName & "1 AS T1 INNER JOIN O" & pTableName & " T0 ON T1.""DocEntry"" = T0.""DocEntry"" WHERE ""DocNum"" = " & pDocNum.ToString & " AND ""Series"" = " & pSeries.ToString & " GROUP BY T1.""DocEntry"", T1.""U_IXVINOR_Dossier"", T1.""LineStatus""", "")
        End Function

    End Class

    Public Class clsOCRD
        ''' <summary>
        ''' Returns the CardType of the business partner with this CardCode.
        ''' </summary>
        Public Shared Function GetCardType(pCardCode As String) As String
            Return SBOTools.GetSelect("SELECT ""CardType"" FROM OCRD WHERE ""CardCode"" = '" & StrClean(pCardCode) & "'")
        End Function
    End Class

    Public Class clsOUDP

        Public Name As String
        Public IXVINOR_Next As String
        Public IXVINOR_Cpt As Integer

        ''' <summary>
        ''' Loads the department's name plus its U_IXVINOR_Next and U_IXVINOR_Cpt fields. It throws
        ''' when no OUDP row has the code.
        ''' </summary>
        Public Sub New(ByVal pCode As String)
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT * FROM OUDP WHERE ""Code"" = '" & StrClean(pCode) & "'", "")
            If lDT.Rows.Count = 0 Then Throw New Exception("Le département SAP (OUDP) avec le code " & pCode & " n'a pas été trouvé")
            Name = lDT.Rows(0)("Name")
            IXVINOR_Next = lDT.Rows(0)("U_IXVINOR_Next")
            IXVINOR_Cpt = lDT.Rows(0)("U_IXVINOR_Cpt")
        End Sub

        Public Shared Sub UpdateIXVINORNextInDB(pCode As String, pNewIXVINOR_Next As String)
            ' Writes straight through ADO; instances already built keep their old IXVINOR_Next.
            ADOcnSBO.Execute("UPDATE OUDP SET ""U_IXVINOR_Next"" = '" & StrClean(pNewIXVINOR_Next) & "' WHERE ""Code"" = '" & StrClean(pCode) & "'")
        End Sub

    End Class

    Public Class clsOPRJ

        ''' <summary>
        ''' Keeps every active project plus any project referenced by a dossier's U_CodeProjet, so
        ''' inactive projects still in use are listed.
        ''' </summary>
        Public Shared Function ProjectsActiveOrInDossier() As Dictionary(Of String, String)
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT ""PrjCode"", ""PrjName"" FROM OPRJ WHERE ""Active"" = 'Y' OR ""PrjCode"" IN (SELECT ""U_CodeProjet"" FROM ""@IXVINOR_DOSSIER"")", "")
            ProjectsActiveOrInDossier = New Dictionary(Of String, String)
            For Each lDR As DataRow In lDT.Rows
                ProjectsActiveOrInDossier.Add(lDR("PrjCode"), lDR("PrjName"))
            Next
        End Function

    End Class

    Public Class clsOPLN

        Public Shared Function PriceLists() As Dictionary(Of String, String)
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT ""ListNum"", ""ListName"" FROM OPLN", "")
            PriceLists = New Dictionary(Of String, String)
            For Each lDR As DataRow In lDT.Rows
                ' ListNum is numeric, so it is converted to a string to use as the key.
                PriceLists.Add(lDR("ListNum").ToString, lDR("ListName"))
            Next
        End Function

    End Class

    Public Class clsNNM1

        ''' <summary>
        ''' Returns series names for the object code in query order. The collection is empty when
        ''' none are defined.
        ''' </summary>
        Public Shared Function Series(ByVal pObjectCode As String) As Collection
            Dim lDT As DataTable = QueryToDataTable(ADOcnSBO, "SELECT ""SeriesName"" FROM NNM1 WHERE ""ObjectCode"" = '" & StrClean(pObjectCode) & "'", "")
            Series = New Collection
            For Each lDR As DataRow In lDT.Rows
                Series.Add(lDR("SeriesName").ToString)
            Next
        End Function

    End Class

End Module
