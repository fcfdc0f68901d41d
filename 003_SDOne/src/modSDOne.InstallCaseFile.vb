' Creates the user table described as a list of dossiers on the connected Business One company,
' then its fields and indexes, checking each item first so that only missing ones are added. The
' single routine walks a fixed sequence: the table first, then each field, with each index placed
' right after the field it covers, because an index can only be built on a column that already
' exists. Every metadata object is requested from SBOcomp, filled in, added and released before
' the next one is requested. The ByRef flag is raised whenever a table or field is added or a
' field is resized, and a failed step is reported through Fatal with the company's last error
' text.
Option Strict Off
Option Explicit On

Imports System.Windows.Forms
Imports SAPbobsCOM
Imports SAPbouiCOM

Partial Module modSDOne

#Region "Installation"

    ''' <summary>
    ''' Brings table IXVINOR_Dossier up to the expected layout. It can run on every start-up because
    ''' each table, field and index is created only when its check reports it missing. Existing
    ''' items are never dropped or altered, except that CodeProjet is widened.
    ''' </summary>
    Public Sub CheckInstallDossier(ByRef modif As Boolean)
        ' Return code of the latest Add, CreateIndex or ResizeUDF call. Every branch treats 0 as
        ' success and any other value as failure.
        Dim SBOError As Integer
        ' Metadata object for the table itself. It is only used inside the creation branch and is
        ' released there.
        Dim Table As SAPbobsCOM.UserTablesMD

        ' The table has to exist before any field or index below can be added, so this check comes
        ' first. If the table is already there, this block adds nothing.
        If IXVINOR_SBOClass.SBOTools.UDTExists("IXVINOR_Dossier") = False Then
            'Create table
            Table = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserTables)
            ' The name is given without the '@' prefix, which Business One adds to the database
            ' table. That is why the index checks below look up "@IXVINOR_DOSSIER".
            Table.TableName = "IXVINOR_Dossier"
            ' Only the table's description is set here; the fields below carry the actual columns.
            Table.TableDescription = "Listes des dossiers"
            ' A no-object table is not tied to a user-defined object. Business One gives it the
            ' standard Code and Name columns, and every field below is added on top of those.
            Table.TableType = SAPbobsCOM.BoUTBTableType.bott_NoObject
            ' Add returns 0 on success and a non-zero error code otherwise. The table is created
            ' in the database at this point.
            SBOError = Table.Add

            If SBOError <> 0 Then
                ' The reason is read from SBOcomp straight after the failed call, before any other
                ' DI call can replace the last error.
                Fatal("Impossible de créer la table IXVINOR_Dossier : " & SBOcomp.GetLastErrorDescription())
            End If

            ' The DI API rejects a new metadata operation while an earlier metadata object is
            ' still referenced. For that reason, each metadata object in this routine is released
            ' as soon as its Add has run.
            System.Runtime.InteropServices.Marshal.ReleaseComObject(Table)

            ' modif is only ever set to True, here and below, and never reset. The caller
            ' therefore has to start it at False, and it then shows whether any table or field was
            ' added or resized during the run. Creating an index alone leaves it unchanged.
            modif = True
        End If

        ' The same pattern repeats for every field: test by table and field name, create a
        ' UserFieldsMD, set its name, description, type and size, call Add, report a failure,
        ' release the object and flag the change. The table name is given without the '@' prefix,
        ' as it was for the table.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Libelle") = False Then
            ' With Option Strict Off, the Object returned by GetBusinessObject goes into the typed
            ' variable without an explicit cast. The variable is scoped to this If block, so each
            ' field gets its own object.
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Libelle"
            UDF.Description = "Libellé"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' For alphanumeric fields, EditSize is the maximum number of characters, here 40.
            UDF.EditSize = 40
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Libelle' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        ' Index presence is checked by name on the physical table '@IXVINOR_DOSSIER', while
        ' CreateIndex takes the table name without the prefix. This check runs on every call, even
        ' when the field above already existed, so an index missing from an older installation is
        ' still added.
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "ILibelle") = False Then
            ' Only the index name is matched, not its column. Renaming an index here would leave
            ' the old one in place and add a second one on the same field.
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "ILibelle", "Libelle", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'ILibelle' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        ' The customer code field is kept at 20 characters. Its index follows immediately because
        ' the index needs this column.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "CardCode") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "CardCode"
            UDF.Description = "Code du client"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 20
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'CardCode' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "ICardCode") = False Then
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "ICardCode", "CardCode", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'ICardCode' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        ' Contact allows 50 characters, while ContactCode below allows only 10.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Contact") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Contact"
            UDF.Description = "Contact"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 50
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Contact' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "ContactCode") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "ContactCode"
            UDF.Description = "Code du contact"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 10
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'ContactCode' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Descriptif") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Descriptif"
            UDF.Description = "Descriptif"
            ' No EditSize is set for this memo field, so it is not bound by the character limits
            ' given to the alphanumeric fields.
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Memo
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Descriptif' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Status") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Status"
            UDF.Description = "Status"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 10
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Status' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        ' The Status index is named after its field, as ILibelle and ICardCode are. Several later
        ' indexes use different names from their fields.
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "IStatus") = False Then
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "IStatus", "Status", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'IStatus' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "DateDebut") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "DateDebut"
            UDF.Description = "Date de début"
            ' Date fields take no EditSize; the same holds for DateFin, DateRetenue, CreateDate
            ' and UpdateDate.
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'DateDebut' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "DateFin") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "DateFin"
            UDF.Description = "Date de fin"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'DateFin' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' CodeProjet is the only field with a second branch. When the field already exists, its
        ' current size is read and it is widened to 20 if smaller.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "CodeProjet") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "CodeProjet"
            UDF.Description = "Code Projet"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 20
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'CodeProjet' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        ElseIf IXVINOR_SBOClass.SBOTools.GetUDFSize("IXVINOR_Dossier", "CodeProjet") < 20 Then
            SBOError = IXVINOR_SBOClass.SBOTools.ResizeUDF("IXVINOR_Dossier", "CodeProjet", 20)
            If SBOError <> 0 Then
                Fatal("Impossible de modifier le champ 'CodeProjet' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            ' A resize counts as a change just like a creation, so the caller sees modif as True.
            modif = True
        End If
        ' The index is named IProject although the field is CodeProjet. It is created after the
        ' create-or-resize step, so it is built on the column as it stands after that step.
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "IProject") = False Then
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "IProject", "CodeProjet", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'IProject' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "CodeAdresse") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "CodeAdresse"
            UDF.Description = "Code adresse"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' CodeAdresse holds up to 50 characters and has no index, unlike the customer and
            ' contact codes.
            UDF.EditSize = 50
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'CodeAdresse' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Adresse") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Adresse"
            UDF.Description = "Adresse"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            ' 254 is the largest size Business One accepts for an alphanumeric field.
            UDF.EditSize = 254
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Adresse' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Commercial") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Commercial"
            UDF.Description = "Commercial"
            ' No EditSize is set for Commercial, Responsable and Service, so the DI API's default
            ' numeric size applies to them. FraisInt and the fields after it are instead limited
            ' to one digit.
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Commercial' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        ' The index name ISlpCode differs from the field name Commercial. IndexExists looks up
        ' only this name, so it must match the name used by any earlier installation, or a second
        ' index is added.
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "ISlpCode") = False Then
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "ISlpCode", "Commercial", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'ISlpCode' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Responsable") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Responsable"
            UDF.Description = "Responsable"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Responsable' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        ' IResp is the index on Responsable; like ISlpCode, its name does not follow the field
        ' name.
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "IResp") = False Then
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "IResp", "Responsable", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'IResp' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Service") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Service"
            UDF.Description = "Service"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Service' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        ' Service gets a non-unique-by-name check like the other indexes, and it is created even
        ' when the field already existed.
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "IService") = False Then
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "IService", "Service", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'IService' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "Retenue") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "Retenue"
            UDF.Description = "Retenue de garantie"
            ' Retenue is a float rather than an alphanumeric or numeric field.
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Float
            ' With the percentage subtype, Business One handles the value with the company's
            ' percentage display settings rather than as a plain amount.
            UDF.SubType = SAPbobsCOM.BoFldSubTypes.st_Percentage
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'Retenue' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "DateRetenue") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "DateRetenue"
            UDF.Description = "Date de retenue"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'DateRetenue' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

        ' TypeDossier is the shortest alphanumeric field, at 8 characters, and it is indexed under
        ' the name ITypeDos.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "TypeDossier") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "TypeDossier"
            UDF.Description = "Type Dossier"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 8
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'TypeDossier' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.IndexExists("@IXVINOR_DOSSIER", "ITypeDos") = False Then
            SBOError = IXVINOR_SBOClass.SBOTools.CreateIndex("IXVINOR_Dossier", "ITypeDos", "TypeDossier", False)
            If SBOError <> 0 Then
                Fatal("Impossible de créer l'index 'ITypeDos' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
        End If

        ' The creation and update stamps are plain fields: two dates and two 100-character
        ' alphanumeric fields. Nothing in this routine fills them.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "CreateDate") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "CreateDate"
            UDF.Description = "Créé par"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'CreateDate' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "CreateUser") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "CreateUser"
            UDF.Description = "Créateur"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 100
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'CreateUser' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If


        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "UpdateDate") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "UpdateDate"
            UDF.Description = "Date de MAJ"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Date
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'UpdateDate' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "UpdateUser") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "UpdateUser"
            UDF.Description = "Modifié par"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Alpha
            UDF.EditSize = 100
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'UpdateUser' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If


        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "FraisInt") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "FraisInt"
            UDF.Description = "FraisInt"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            ' EditSize 1 on a numeric field limits it to a single digit, 0 to 9.
            UDF.EditSize = 1
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'FraisInt' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If


        ' cActClot, cAchSto and cActEnCour repeat FraisInt's one-digit numeric layout. None of
        ' these four fields gets an index.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "cActClot") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "cActClot"
            UDF.Description = "cActClot"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            UDF.EditSize = 1
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'cActClot' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If


        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "cAchSto") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "cAchSto"
            UDF.Description = "cAchSto"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            UDF.EditSize = 1
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'cAchSto' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If


        ' This is the last field in the sequence. A field added after it needs the same check,
        ' create, report, release and flag steps to keep the routine repeatable on every start-up.
        If IXVINOR_SBOClass.SBOTools.UDFExists("IXVINOR_Dossier", "cActEnCour") = False Then
            Dim UDF As SAPbobsCOM.UserFieldsMD = SBOcomp.GetBusinessObject(SAPbobsCOM.BoObjectTypes.oUserFields)
            UDF.TableName = "IXVINOR_Dossier"
            UDF.Name = "cActEnCour"
            UDF.Description = "cActEnCour"
            UDF.Type = SAPbobsCOM.BoFieldTypes.db_Numeric
            UDF.EditSize = 1
            SBOError = UDF.Add
            If SBOError <> 0 Then
                Fatal("Impossible de créer le champ 'cActEnCour' pour la table 'IXVINOR_Dossier' : " & SBOcomp.GetLastErrorDescription())
            End If
            System.Runtime.InteropServices.Marshal.ReleaseComObject(UDF)
            modif = True
        End If

    End Sub

#End Region

End Module
