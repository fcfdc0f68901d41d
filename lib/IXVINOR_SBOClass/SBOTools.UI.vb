Imports System.IO

Partial Public Class SBOTools

    ''' <summary>Helpers on the UI API.</summary>
    Public Class UI
        Private Shared ReadOnly _menus As New MenuTools

        Public Shared ReadOnly Property Menus As MenuTools
            Get
                Return _menus
            End Get
        End Property

        Public Class MenuTools
            ''' <summary>Adds the entry pUID under pParent, or hands back the one already there.</summary>
            Public Function Add(ByVal pParent As SAPbouiCOM.Menus, ByVal pUID As String, ByVal pCaption As String, ByVal pType As SAPbouiCOM.BoMenuType,
                                ByVal pPosition As Integer, ByVal pEnabled As Boolean, ByVal pChecked As Boolean, ByVal pImage As String) As SAPbouiCOM.MenuItem
                If pParent.Exists(pUID) Then Return pParent.Item(pUID)
                Dim p As SAPbouiCOM.MenuCreationParams = SBOapp.CreateObject(SAPbouiCOM.BoCreatableObjectType.cot_MenuCreationParams)
                p.UniqueID = pUID
                p.String = pCaption
                p.Type = pType
                p.Position = pPosition
                p.Enabled = pEnabled
                p.Checked = pChecked
                If pImage <> "" Then p.Image = pImage
                Return pParent.AddEx(p)
            End Function

            ''' <summary>Enables or disables the entry pUID; a missing entry is ignored unless pMustExist.</summary>
            Public Sub Enable(ByVal pParent As SAPbouiCOM.Menus, ByVal pUID As String, ByVal pEnable As Boolean, ByVal pMustExist As Boolean)
                If pParent.Exists(pUID) Then
                    pParent.Item(pUID).Enabled = pEnable
                ElseIf pMustExist Then
                    Throw New ArgumentException("Menu " & pUID & " introuvable")
                End If
            End Sub

            Public Sub RemoveIfExists(ByVal pParent As SAPbouiCOM.Menus, ByVal pUID As String)
                If pParent.Exists(pUID) Then pParent.RemoveEx(pUID)
            End Sub
        End Class

        Public Class Grid
            Public Shared Sub EditableAllColumns(ByVal pGrid As SAPbouiCOM.Grid, ByVal pEditable As Boolean)
                For i As Integer = 0 To pGrid.Columns.Count - 1
                    pGrid.Columns.Item(i).Editable = pEditable
                Next
            End Sub

            ''' <summary>The row itself when it is a leaf, else the first leaf below the group row.</summary>
            Public Shared Function GetLeafOfRow(ByVal pGrid As SAPbouiCOM.Grid, ByVal pRow As Integer) As Integer
                Dim r As Integer = pRow
                While Not pGrid.Rows.IsLeaf(r) AndAlso r < pGrid.Rows.Count - 1
                    r += 1
                End While
                Return r
            End Function

            ''' <summary>Fills the data table with the rows of pRs, a column per field typed from the field's type.</summary>
            Public Shared Sub LoadFromRecordset(ByVal pDataTable As SAPbouiCOM.DataTable, ByVal pRs As ADODB.Recordset)
                With pDataTable
                    .Clear()
                    For i As Integer = 0 To pRs.Fields.Count - 1
                        Select Case pRs.Fields(i).Type
                            Case ADODB.DataTypeEnum.adDBTimeStamp : .Columns.Add(pRs.Fields(i).Name, SAPbouiCOM.BoFieldsType.ft_Date)
                            Case ADODB.DataTypeEnum.adInteger, ADODB.DataTypeEnum.adSmallInt, ADODB.DataTypeEnum.adBigInt : .Columns.Add(pRs.Fields(i).Name, SAPbouiCOM.BoFieldsType.ft_Integer)
                            Case ADODB.DataTypeEnum.adDouble, ADODB.DataTypeEnum.adDecimal, ADODB.DataTypeEnum.adNumeric, ADODB.DataTypeEnum.adCurrency : .Columns.Add(pRs.Fields(i).Name, SAPbouiCOM.BoFieldsType.ft_Sum)
                            Case Else : .Columns.Add(pRs.Fields(i).Name, SAPbouiCOM.BoFieldsType.ft_AlphaNumeric, 254)
                        End Select
                    Next
                    Dim Ligne As Integer = 0
                    Do Until pRs.EOF
                        .Rows.Add()
                        For i As Integer = 0 To pRs.Fields.Count - 1
                            If Not IsDBNull(pRs.Fields(i).Value) Then .SetValue(i, Ligne, pRs.Fields(i).Value)
                        Next
                        Ligne += 1
                        pRs.MoveNext()
                    Loop
                End With
            End Sub
        End Class

        Public Class ComboBox
            ''' <summary>Fills the combo with the rows of pSql (value, description; one column: both), after an empty line when pAddEmpty.</summary>
            Public Shared Sub LoadValidValuesByInLine(ByVal pCombo As SAPbouiCOM.ComboBox, ByVal pSql As String, ByVal pAddEmpty As Boolean)
                ClearComboBox(pCombo)
                If pAddEmpty Then pCombo.ValidValues.Add("", "")
                Dim rs As SAPbobsCOM.Recordset = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.BoRecordset)
                rs.DoQuery(pSql)
                While Not rs.EoF
                    Dim v As String = CStr(If(rs.Fields.Item(0).Value, ""))
                    pCombo.ValidValues.Add(v, If(rs.Fields.Count > 1, CStr(If(rs.Fields.Item(1).Value, "")), v))
                    rs.MoveNext()
                End While
            End Sub
        End Class
    End Class

    Public Shared Sub ClearComboBox(ByVal pCombo As SAPbouiCOM.ComboBox)
        While pCombo.ValidValues.Count > 0
            pCombo.ValidValues.Remove(0, SAPbouiCOM.BoSearchKey.psk_Index)
        End While
    End Sub

    ''' <summary>Selects the clicked row of a multi-selection grid, or unselects it when it was selected.</summary>
    Public Shared Sub SelectGridRow(ByVal pGrid As SAPbouiCOM.Grid, ByVal pEvent As SAPbouiCOM.ItemEvent)
        Dim sel As SAPbouiCOM.SelectedRows = pGrid.Rows.SelectedRows
        Dim others As New List(Of Integer)
        For i As Integer = 0 To sel.Count - 1
            Dim r As Integer = sel.Item(i, SAPbouiCOM.BoOrderType.ot_RowOrder)
            If r <> pEvent.Row Then others.Add(r)
        Next
        If others.Count = sel.Count Then
            sel.Add(pEvent.Row)
        Else
            sel.Clear()
            For Each r As Integer In others
                sel.Add(r)
            Next
        End If
    End Sub

    ''' <summary>Right-justifies the grid's columns that hold numbers.</summary>
    Public Shared Sub SetRightJustifiedColumns(ByVal pGrid As SAPbouiCOM.Grid)
        For i As Integer = 0 To pGrid.Columns.Count - 1
            Select Case pGrid.DataTable.Columns.Item(pGrid.Columns.Item(i).UniqueID).Type
                Case SAPbouiCOM.BoFieldsType.ft_Integer, SAPbouiCOM.BoFieldsType.ft_Float, SAPbouiCOM.BoFieldsType.ft_Sum, SAPbouiCOM.BoFieldsType.ft_Price,
                     SAPbouiCOM.BoFieldsType.ft_Quantity, SAPbouiCOM.BoFieldsType.ft_Percent, SAPbouiCOM.BoFieldsType.ft_Rate, SAPbouiCOM.BoFieldsType.ft_Measure,
                     SAPbouiCOM.BoFieldsType.ft_ShortNumber
                    pGrid.Columns.Item(i).RightJustified = True
            End Select
        Next
    End Sub

    Public Shared Function FormExists(ByVal pFormUID As String) As Boolean
        For i As Integer = 0 To SBOapp.Forms.Count - 1
            If SBOapp.Forms.Item(i).UniqueID = pFormUID Then Return True
        Next
        Return False
    End Function

    ''' <summary>Reads a form file (.srf) to hand to LoadBatchActions: XML declaration and comments left out.</summary>
    Public Shared Function LoadAndCleanSRF(ByVal pFile As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(pFile.Replace("\"c, Path.DirectorySeparatorChar))
        For Each n As XmlNode In doc.SelectNodes("//comment()")
            n.ParentNode.RemoveChild(n)
        Next
        If TypeOf doc.FirstChild Is XmlDeclaration Then doc.RemoveChild(doc.FirstChild)
        Return doc
    End Function

    ' Key of a form's layout in the local settings.
    Private Shared Function LayoutKey(ByVal pForm As SAPbouiCOM.Form, ByVal pSuffix As String) As String
        Return SBOcomp.UserName & "|" & pForm.TypeEx & If(pSuffix, "")
    End Function

    ''' <summary>Puts back the size and position the user left the form in (pSizeAndPosition); pReset forgets them instead.</summary>
    Public Shared Sub FormLoadSettings(ByVal pApp As String, ByVal pFormUID As String, ByVal pSizeAndPosition As Boolean, Optional ByVal pReset As Boolean = False, Optional ByVal pSuffix As String = "")
        Dim f As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        If pReset Then
            IXVINOR_ClassLib.Objets.LocalSaveSetting(pApp, "Form", LayoutKey(f, pSuffix), "")
            Exit Sub
        End If
        If Not pSizeAndPosition Then Exit Sub
        Dim v() As String = IXVINOR_ClassLib.Objets.LocalGetSetting(pApp, "Form", LayoutKey(f, pSuffix), "").Split(";"c)
        If v.Length <> 4 Then Exit Sub
        f.Left = CInt(v(0)) : f.Top = CInt(v(1)) : f.Width = CInt(v(2)) : f.Height = CInt(v(3))
    End Sub

    ''' <summary>Keeps the size and position of the form for the user (pReset: forgets them).</summary>
    Public Shared Sub FormSaveSettings(ByVal pApp As String, ByVal pFormUID As String, ByVal pSizeAndPosition As Boolean, Optional ByVal pReset As Boolean = False, Optional ByVal pSuffix As String = "")
        If Not pSizeAndPosition OrElse Not FormExists(pFormUID) Then Exit Sub
        Dim f As SAPbouiCOM.Form = SBOapp.Forms.Item(pFormUID)
        IXVINOR_ClassLib.Objets.LocalSaveSetting(pApp, "Form", LayoutKey(f, pSuffix), If(pReset, "", f.Left & ";" & f.Top & ";" & f.Width & ";" & f.Height))
    End Sub

    ''' <summary>Runs the saved query pQuery of category pCategory through its menu entry "UQ" + internal key: the client opens
    ''' its result window (form type "key-U-R", data source OUQR).</summary>
    Public Shared Sub ExecuteUserQuery(ByVal pCategory As String, ByVal pQuery As String)
        Dim key As String = GetInternalKeyQuery(pCategory, pQuery)
        If key = "" Then Throw New ArgumentException("Requête " & pCategory & " / " & pQuery & " introuvable")
        SBOapp.ActivateMenuItem("UQ" & key)
    End Sub

End Class
