Partial Public Class SBOTools

    ''' <summary>Helpers on the DI API.</summary>
    Public Class DI

        ''' <summary>Copies the user fields of pSource into the same-named fields of pTarget (documents, lines, expenses...).
        ''' pIgnoreErrors: a field missing or refused in the target is skipped. An empty source value is not copied.</summary>
        Public Shared Sub UserFieldsCopy(ByVal pSource As Object, ByVal pTarget As Object, ByVal pIgnoreErrors As Boolean)
            ' Late binding on Object serves any DI object with UserFields; source fields are
            ' walked by index and found in the target by name.
            Dim src As Object = pSource.UserFields.Fields
            Dim dst As Object = pTarget.UserFields.Fields
            For i As Integer = 0 To src.Count - 1
                Dim f As Object = src.Item(i)
                ' Empty values are skipped, so an empty source field leaves the target's value
                ' unchanged rather than clearing it.
                If IsNothing(f.Value) OrElse IsDBNull(f.Value) OrElse f.Value.ToString() = "" Then Continue For
                Try
                    dst.Item(f.Name).Value = f.Value
                Catch ex As Exception
                    ' Without pIgnoreErrors the first missing or refused field aborts the copy,
                    ' and the fields already set stay set.
                    If Not pIgnoreErrors Then Throw
                End Try
            Next
        End Sub

        ''' <summary>Gets DI objects from a company (Nothing: the tools' company) and releases them on Dispose.</summary>
        Public Class BusinessObjectManager
            Implements IDisposable
            Private ReadOnly _comp As SAPbobsCOM.Company
            Private ReadOnly _objects As New List(Of Object)

            Public Sub New(ByVal pCompany As SAPbobsCOM.Company)
                _comp = If(pCompany, SBOcomp)
            End Sub

            Public Function GetBusinessObject(ByVal pType As SAPbobsCOM.BoObjectTypes) As Object
                Dim o As Object = _comp.GetBusinessObject(pType)
                ' Each object handed out is remembered for Dispose; none may be used after
                ' Dispose.
                _objects.Add(o)
                Return o
            End Function

            Public Sub Dispose() Implements IDisposable.Dispose
                For Each o As Object In _objects
                    ' ReleaseComObject frees the COM reference at once instead of waiting for
                    ' garbage collection; clearing the list makes a second Dispose do nothing.
                    If o IsNot Nothing AndAlso Marshal.IsComObject(o) Then Marshal.ReleaseComObject(o)
                Next
                _objects.Clear()
            End Sub
        End Class

        ''' <summary>
        ''' Applies a file of user metadata definitions (.o1umd): a DataSet in XML with the tables
        ''' OUTB (TableName, Descr, ObjectType), CUFD (TableID, FieldID, AliasID, Descr, TypeID, EditType, SizeID, EditSize, Dflt, NotNull, RTable)
        ''' and UFD1 (TableID, FieldID, FldValue, Descr), in the host's own columns (TableID "@NAME" for a user table).
        ''' Missing tables and fields are created, fields grown to the size of the file.
        ''' </summary>
        Public Class UserMetaDataDefinitionsManager
            ''' <summary>
            ''' The expected order is LoadDefs, SearchWhatToDo, optionally GetUserConfirmation, then
            ''' DoWhatToDo, which works only from the three lists below.
            ''' </summary>
            Public ds As New DataSet
            ''' <summary>
            ''' Filled by SearchWhatToDo: OUTB rows of tables to create, CUFD rows of fields to add,
            ''' CUFD rows of fields to grow; a CUFD row goes into at most one of these.
            ''' </summary>
            Private ReadOnly _tables As New List(Of DataRow)
            Private ReadOnly _fields As New List(Of DataRow)
            Private ReadOnly _resize As New List(Of DataRow)

            Public Sub LoadDefs(ByVal pFile As String)
                ' A new DataSet keeps tables of an earlier file apart; the lists are rebuilt only
                ' by SearchWhatToDo.
                ds = New DataSet
                ds.ReadXml(pFile)
            End Sub

            Private Function Rows(ByVal pTable As String) As IEnumerable(Of DataRow)
                ' A file without the table yields no rows rather than an error.
                If Not ds.Tables.Contains(pTable) Then Return New DataRow() {}
                Return ds.Tables(pTable).Rows.Cast(Of DataRow)()
            End Function

            Private Shared Function Txt(ByVal r As DataRow, ByVal pCol As String) As String
                ' A missing column or DBNull reads as "", so optional columns may be left out of
                ' the file.
                If Not r.Table.Columns.Contains(pCol) OrElse IsDBNull(r(pCol)) Then Return ""
                Return CStr(r(pCol))
            End Function

            Private Shared Function Num(ByVal r As DataRow, ByVal pCol As String) As Integer
                ' Val reads the leading number and ignores the rest: "" gives 0, "12abc" gives 12.
                Return CInt(Val(Txt(r, pCol)))
            End Function

            ''' <summary>Lists what the database lacks; True when there is something to do.</summary>
            Public Function SearchWhatToDo() As Boolean
                ' Cleared first so a second call does not queue the same rows twice.
                _tables.Clear() : _fields.Clear() : _resize.Clear()
                For Each r In Rows("OUTB")
                    If Not UDTExists(Txt(r, "TableName")) Then _tables.Add(r)
                Next
                For Each r In Rows("CUFD")
                    Dim t As String = Txt(r, "TableID"), a As String = Txt(r, "AliasID")
                    If Not UDFExists(t, a) Then
                        _fields.Add(r)
                    ElseIf "AN".Contains(Txt(r, "TypeID")) AndAlso GetUDFSize(t, a) < Num(r, "EditSize") Then
                        _resize.Add(r)
                    End If
                Next
                Return _tables.Count + _fields.Count + _resize.Count > 0
            End Function

            Public Function GetUserConfirmation(ByVal pAsk As Boolean) As Boolean
                If Not pAsk Then Return True
                Return SBOapp.MessageBox("Mise à jour de la base : " & _tables.Count & " table(s) et " & _fields.Count & " champ(s) à créer, " &
                                         _resize.Count & " champ(s) à agrandir. Continuer ?", 1, "Oui", "Non") = 1
            End Function

            ''' <summary>Does what SearchWhatToDo found. pOnProgress / pOnError (Action(Of String), may be Nothing) get the steps and the errors.</summary>
            Public Function DoWhatToDo(ByVal pShowProgress As Boolean, ByVal pStopOnError As Boolean, ByVal pOnProgress As Object, ByVal pOnError As Object) As Boolean
                Dim ok As Boolean = True
                Dim comp As SAPbobsCOM.Company = SBOcomp
                ' Tables come first so that fields on a new user table find it.
                For Each r In _tables.Concat(_fields).Concat(_resize)
                    Dim isTable As Boolean = r.Table.TableName = "OUTB"
                    ' Label of the step, e.g. TableID OINV with AliasID Ref gives OINV.U_Ref.
                    Dim etape As String = If(isTable, Txt(r, "TableName"), Txt(r, "TableID") & ".U_" & Txt(r, "AliasID"))
                    If pShowProgress Then SetStatusBarMessage("Mise à jour de la base : " & etape, SAPbouiCOM.BoMessageTime.bmt_Short, False)
                    If pOnProgress IsNot Nothing Then pOnProgress.Invoke(etape)
                    Dim ret As Integer
                    If isTable Then
                        Dim md As SAPbobsCOM.UserTablesMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
                        ' The file names user tables with their leading @, which is stripped
                        ' before the name is given to the metadata object.
                        md.TableName = Txt(r, "TableName").TrimStart("@"c)
                        md.TableDescription = Txt(r, "Descr")
                        md.TableType = Num(r, "ObjectType")
                        ret = md.Add()
                    ElseIf _resize.Contains(r) Then
                        ret = ResizeUDF(Txt(r, "TableID"), Txt(r, "AliasID"), Num(r, "EditSize"))
                    Else
                        ret = AddField(comp, r)
                    End If
                    If ret <> 0 Then
                        ok = False
                        Dim msg As String = etape & " : " & comp.GetLastErrorDescription()
                        ' A failure is logged and reported and leaves ok False even if later steps
                        ' succeed; pStopOnError ends the run at the first failure.
                        AddLog(msg, 0)
                        If pOnError IsNot Nothing Then pOnError.Invoke(msg)
                        If pStopOnError Then Exit For
                    End If
                Next
                Return ok
            End Function

            Private Function AddField(ByVal comp As SAPbobsCOM.Company, ByVal r As DataRow) As Integer
                Dim md As SAPbobsCOM.UserFieldsMD = comp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
                md.TableName = Txt(r, "TableID")
                md.Name = Txt(r, "AliasID")
                md.Description = Txt(r, "Descr")
                ' The position of TypeID's first letter in AMNDB becomes the type number: A 0, M
                ' 1, N 2, D 3, B 4; an empty TypeID reads as A, and an unknown letter gives -1,
                ' raised to 0.
                md.Type = Math.Max(0, "AMNDB".IndexOf((Txt(r, "TypeID") & "A").Substring(0, 1)))
                ' Any other EditType leaves the subtype at its default.
                Select Case Txt(r, "EditType")
                    Case "T" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Time
                    Case "P" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Price
                    Case "Q" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Quantity
                    Case "%" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
                    Case "S" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Sum
                    Case "R" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Rate
                    Case "M" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Measurement
                    Case "B" : md.SubType = SAPbobsCOM.BoFldSubTypes.st_Link
                End Select
                ' A size of 0 or a missing size is not set, so the object's own default stays.
                If Num(r, "SizeID") > 0 Then md.Size = Num(r, "SizeID")
                If Num(r, "EditSize") > 0 Then md.EditSize = Num(r, "EditSize")
                md.DefaultValue = Txt(r, "Dflt")
                md.Mandatory = If(Txt(r, "NotNull") = "Y", SAPbobsCOM.BoYesNoEnum.tYES, SAPbobsCOM.BoYesNoEnum.tNO)
                md.LinkedTable = Txt(r, "RTable")
                Dim first As Boolean = True
                For Each v In Rows("UFD1")
                    ' Valid values are matched on TableID and FieldID, not on AliasID.
                    If Txt(v, "TableID") = Txt(r, "TableID") AndAlso Txt(v, "FieldID") = Txt(r, "FieldID") Then
                        ' The collection starts with one current entry, so the first value fills
                        ' it and each later one adds a new entry first: three rows give fill, Add,
                        ' fill, Add, fill.
                        If Not first Then md.ValidValues.Add()
                        md.ValidValues.Value = Txt(v, "FldValue")
                        md.ValidValues.Description = Txt(v, "Descr")
                        first = False
                    End If
                Next
                ' The DI return code; anything but 0 sends DoWhatToDo to the company's last error
                ' description.
                Return md.Add()
            End Function
        End Class
    End Class
End Class
