Imports System.Data.Common
Imports ISH.XMLStructure
Imports ISH.Crypto

''' <summary>
''' Data access for a user and permission administration front end on SQL Server. Each database
''' method builds a SQL string, runs it through the shared m_DataSource, and returns a DataTable, a
''' single value or nothing. InitializeDatasource must run first, because it creates m_DataSource
''' from the decrypted connection string. Links are stored in ixXTab and ISH_DOX.SEC_ASSIGN, where
''' XId selects the kind of link (in ixXTab: 1 user to group, 9 group to right, 4 project to group).
''' GetItemsSource sets a TableName on each table it loads, and UpdateRow and InsertRow later use
''' that name as the target table.
''' </summary>
Public Class Database
    ''' <summary>
    ''' Public and shared, so other code such as the DBLayerDOX calls below is handed this same
    ''' instance. It stays Nothing until InitializeDatasource has run.
    ''' </summary>
    Public Shared m_DataSource As ISHDataSource
    ''' <summary>
    ''' Salt passed to every AESCrypto call in ConnStr. A stored connection string can only be read
    ''' back with the same password and salt pair that wrote it.
    ''' </summary>
    Friend Const CryptoSalt As String = "zyxwvu"
    ''' <summary>
    ''' Password that ConnStr pairs with CryptoSalt. Changing either constant makes connection
    ''' strings already stored unreadable.
    ''' </summary>
    Friend Const CryptoPwd As String = "abcdef"
    ''' <summary>
    ''' Key under which ISH.PropertyService keeps the encrypted connection string.
    ''' </summary>
    Friend Const PropConnStr As String = "ConnectionString"

    ''' <summary>
    ''' Returns the connection string using the encrypted value stored in the property file
    ''' </summary>
    ''' <returns></returns>
    Friend Shared Property ConnStr As String
        Get
            ' The property store holds only the encrypted text, so every read decrypts it with the
            ' fixed password and salt.
            Return AESCrypto.DecryptByPassword(ISH.PropertyService.[Get](PropConnStr), CryptoPwd, CryptoSalt)
        End Get
        Set(value As String)
            ' Only the encrypted form is written to the property store. The getter reverses this.
            ISH.PropertyService.Set(PropConnStr, AESCrypto.EncryptByPassword(value, CryptoPwd, CryptoSalt))
        End Set
    End Property

    ''' <summary>
    ''' Creates m_DataSource from the connection string and opens it. Every other database method
    ''' depends on this having run first.
    ''' </summary>
    Friend Shared Sub InitializeDatasource()
        ' Read once into a local, so the property is decrypted a single time for all the checks
        ' below.
        Dim tConnStr As String = ConnStr

        ' An empty connection string shows a message and then ends the whole application through
        ' End, so nothing later runs without a data source.
        Select Case tConnStr
            Case String.Empty
                MsgBox("Es wurde keine Datenbankverbindung angegeben!", MsgBoxStyle.Critical)
                End

            Case Else
        End Select
        ' A parameterless instance is created first so the LocalDB branch can set its connection
        ' string on it. The other branch replaces this instance with a constructed one.
        m_DataSource = New ISHSqlServerDS

        ' Like with asterisks matches the text (LocalDB) anywhere in the string. Such strings are
        ' handed over whole instead of being split.
        If tConnStr Like "*(LocalDB)*" Then

            DirectCast(m_DataSource, ISHSqlServerDS).LocalDBConnStr = tConnStr
        Else

            ' The string must then have at least four semicolon-separated fields, or reading
            ' tArr(2) or tArr(3) raises IndexOutOfRangeException. Example: 'A;B;;' splits into A,
            ' B and two empty fields and takes the two-argument constructor, while 'A;B;C;D' takes
            ' the four-argument one.
            Dim tArr() As String = tConnStr.Split(";")

            'Datasource
            If tArr(2) = String.Empty And tArr(3) = String.Empty Then

                'Datasource
                m_DataSource = New ISHSqlServerDS(tArr(0), tArr(1))

            Else

                'Datasource
                m_DataSource = New ISHSqlServerDS(tArr(0), tArr(1), tArr(2), tArr(3))
            End If

            ' The DBLog property is only applied here, so LocalDB connections never receive it.
            DirectCast(m_DataSource, ISHSqlServerDS).DBLogEnabled = ISH.PropertyService.[Get](Of Boolean)("DBLog", False)

        End If
        ' A failed open only shows a message. Unlike the empty-string case, the program keeps
        ' running with the data source whose open returned False.
        If Not m_DataSource.OpenConnection Then
            MsgBox("Es konnte keine Verbindung zu der angegebenen Datenbank hergestellt werden!", MsgBoxStyle.Critical)
        End If

    End Sub

    ''' <summary>
    ''' Distinct ProvidedName values of all rights. On a query error the message is shown and the
    ''' empty table created above is returned.
    ''' </summary>
    Public Shared Function GetBereiche() As DataTable
        Dim tTbl As New DataTable
        Try
            tTbl = m_DataSource.RunQuery("select distinct providedname from T_RKVVSecPolicy")

        Catch ex As Exception
            MsgBox("Beim Laden der Bereiche ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return tTbl
    End Function

    ''' <summary>
    ''' Type selects what the grid shows. The fixed names load whole tables. Any other Type is read
    ''' as a one-letter prefix plus a link code such as Gr2Us and then needs Id. Prefix D lists the
    ''' items already linked to Id, and any other prefix lists those not yet linked.
    ''' </summary>
    Public Shared Function GetItemsSource(ByVal Type As String, Optional ByVal Id As String = "", Optional ByVal DoxBereichID As String = "") As DataTable
        Dim tTbl As New DataTable
        Dim QStr As String = ""
        Dim TableName As String = ""
        Select Case Type
            Case "User", "SelectUser"
                ' Checked is a bit column fixed at 0 so each row starts with an unticked box.
                ' Checked and every computed column below (counts, PasswordSet,
                ' ExistsInT_FMS_Person) are left out of the writes in UpdateRow and InsertRow.
                QStr = "select " & vbCrLf

                QStr &= "Convert(bit,'0') as Checked, us.Id,[User],[OIDC_LoginName],RZ,Name,us.PNR,rtrim(ltrim(us.DSTNRZK)) as DSTNRZK,Email,Organisation,ixFMS,Workstation,Notebook,[IT-Koordinator],LastLogin,Remind,PasswordExpireDate," & vbCrLf

                ' The IDENT column comes from the alias pers, which is only joined further down
                ' when the same ShowIpaIdent property is true. Both checks must read the same
                ' setting, or the query names an alias that does not exist.
                If ISH.PropertyService.Get(Of Boolean)("ShowIpaIdent", False) Then
                    QStr &= "rtrim(pers.IDENT) as IDENT," & vbCrLf
                End If

                QStr &= "[Status],[LizenzType]," & vbCrLf
                ' PasswordSet is 1 when the stored password is neither NULL nor empty. The
                ' password column itself is not selected.
                QStr &= "convert(bit,case when isnull(us.password,'')='' then 0 else 1 end) as PasswordSet, us.Mandant_ID, us.Aktenzahl, " & vbCrLf
                ' ev.EventId depends on the ev join added further down under the same ShowPMFinish
                ' check, so the two must stay in step.
                If ISH.PropertyService.Get(Of Boolean)("ShowPMFinish", False) Then
                    QStr &= "ev.EventId," & vbCrLf
                End If
                ' Each count comes from a grouped sub-query that is left-joined on the user id, so
                ' a user without links gets NULL rather than 0.
                QStr &= "GroupGes.GroupsGes, RightsGes.RightsGes, RightsWrite.RightsWrite, LiegGes.LiegGes," & vbCrLf
                QStr &= "convert(bit,case when isnull(T_FMS_PersonTable.PNR,'') ='' then 0 else 1 end) as ExistsInT_FMS_Person " & vbCrLf
                QStr &= vbCrLf
                QStr &= "from ixuser as us" & vbCrLf
                QStr &= vbCrLf
                QStr &= "left join " & vbCrLf
                QStr &= "(" & vbCrLf
                ' XId 1 rows link a user in Id1 to a group in Id2. Counting them per Id1 gives the
                ' number of group memberships.
                QStr &= vbTab & "select ID1, COUNT(*) as GroupsGes fROM dbo.ixXTab where XId = '1' group by Id1" & vbCrLf
                QStr &= ") as GroupGes on GroupGes.Id1 = us.Id" & vbCrLf
                QStr &= vbCrLf
                QStr &= "left join " & vbCrLf
                QStr &= "(" & vbCrLf
                ' Rights are reached in two hops: user to group by XId 1, then group (Id1) to
                ' right (Id2) by XId 9. COUNT(distinct) stops a right granted through two groups
                ' from counting twice, and only rights with AllowWrite not 0 are counted.
                QStr &= vbTab & "select xusgr.UserID, COUNT(distinct ri.ID) RightsWrite" & vbCrLf
                QStr &= vbTab & "from " & vbCrLf
                QStr &= vbTab & "(" & vbCrLf
                QStr &= vbTab & vbTab & "select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbCrLf
                QStr &= vbTab & ") xusgr" & vbCrLf
                QStr &= vbTab & "inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbCrLf
                QStr &= vbTab & "inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbCrLf
                QStr &= vbTab & "where ri.AllowWrite <> 0 " & vbCrLf
                QStr &= vbTab & "group by xusgr.UserID" & vbCrLf
                QStr &= ") as RightsWrite on RightsWrite.UserID = us.Id" & vbCrLf
                QStr &= vbCrLf
                QStr &= "left join " & vbCrLf
                QStr &= "(" & vbCrLf
                ' Same two-hop path without the AllowWrite filter. Where both values exist,
                ' RightsGes is therefore never below RightsWrite.
                QStr &= vbTab & "select xusgr.UserID, COUNT(distinct ri.ID) RightsGes" & vbCrLf
                QStr &= vbTab & "from " & vbCrLf
                QStr &= vbTab & "(" & vbCrLf
                QStr &= vbTab & vbTab & "select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbCrLf
                QStr &= vbTab & ") xusgr" & vbCrLf
                QStr &= vbTab & "inner join (select Id1 GroupID, Id2 RightID from ixXTab where xid = 9) xgrri on xusgr.GroupID = xgrri.GroupID" & vbCrLf
                QStr &= vbTab & "inner join T_RKVVSecPolicy ri on xgrri.RightID = ri.ID" & vbCrLf
                QStr &= vbTab & "group by xusgr.UserID" & vbCrLf
                QStr &= ") as RightsGes on RightsGes.UserID = us.Id" & vbCrLf
                QStr &= vbCrLf
                QStr &= "left join " & vbCrLf
                QStr &= "(" & vbCrLf
                ' Projects hang on groups through XId 4, with the project in Id1 and the group in
                ' Id2, which is the reverse order of the user link. Only projects with ClassId 2
                ' are counted.
                QStr &= vbTab & "select xusgr.UserID, COUNT(distinct fms.ID) LiegGes" & vbCrLf
                QStr &= vbTab & "from " & vbCrLf
                QStr &= vbTab & "(" & vbCrLf
                QStr &= vbTab & vbTab & "select Id1 UserID, Id2 GroupID from ixXTab where xid = 1" & vbCrLf
                QStr &= vbTab & ") xusgr" & vbCrLf
                QStr &= vbTab & "inner join (select Id2 GroupID, Id1 FMSID from ixXTab where xid = 4) xgrfms on xusgr.GroupID = xgrfms.GroupID" & vbCrLf
                QStr &= vbTab & "inner join fmsProject fms on xgrfms.FMSID = fms.id" & vbCrLf
                QStr &= vbTab & "where fms.ClassId=2" & vbCrLf
                QStr &= vbTab & "group by xusgr.UserID" & vbCrLf
                QStr &= ") as LiegGes on LiegGes.UserID = us.Id" & vbCrLf
                QStr &= vbCrLf
                QStr &= "left join" & vbCrLf
                QStr &= "(" & vbCrLf
                ' Grouped by pnr, so a person number with several T_FMS_Person rows joins once and
                ' does not multiply user rows.
                QStr &= vbTab & "select pnr from T_FMS_Person group by pnr" & vbCrLf
                QStr &= ") as T_FMS_PersonTable on T_FMS_PersonTable.PNR = us.PNR" & vbCrLf
                If ISH.PropertyService.Get(Of Boolean)("ShowPMFinish", False) Then
                    ' Only open events (StatusNum below 40) of area Rechte and sub-area Abwesend
                    ' are joined. A user with several such events appears once per event.
                    QStr &= "left join T_PM_EVROOT as ev on ev.EventSenderId=us.PNR and ev.StatusNum<40 and ev.Bereich='Rechte' and ev.SubBereich='Abwesend'" & vbCrLf
                End If
                If ISH.PropertyService.Get(Of Boolean)("ShowIpaIdent", False) Then
                    ' Both sides are padded to seven characters before comparing, so a number
                    ' stored as 123 matches one stored as 0000123. Only person rows with DVERNR 1
                    ' join.
                    QStr &= "left join T_FMS_Person as pers on Right('0000000' + convert(varchar,pers.PNR),7)=Right('0000000' + convert(varchar,us.PNR),7) and pers.DVERNR=1 " & vbCrLf
                End If
                QStr &= "order by Name"
                ' The table name is kept on the result so UpdateRow and InsertRow write these rows
                ' back to ixuser.
                TableName = "ixuser"
            Case "Gruppen", "SelectGruppen"
                ' ix groups and DOX groups are merged into one list. TypeName ('ix' or 'dox')
                ' tells UpdateRow and InsertRow which table a row belongs to.
                QStr = "select Convert(bit,'0') as Checked,* from ("
                ' ix group names begin with a two-letter type code. The code becomes Typ and the
                ' trimmed rest becomes NAME. Example: 'LG Nord' (length 7) gives SUBSTRING from 3
                ' for 5 characters, ' Nord', trimmed to 'Nord'.
                QStr &= "select * from (select ID, LEFT(Name,2) as Typ, rtrim(ltrim(SUBSTRING(Name,3,LEN(Name)-2))) as NAME,Remark, LDAPGroup, ForceLDAPAssign, -1 as GROUPTYPE, 'ix' as TypeName, ExcludeWeb" & vbCrLf
                QStr &= "from ixgroup as groups  where LEFT(Name,2) in ('LG','KG','OG','CG','SG') " & vbCrLf
                ' UNION, not UNION ALL, so whole rows that are equal in both parts appear once.
                QStr &= "union" & vbCrLf
                QStr &= "SELECT ID, 'DOX' as Typ, Name, DESCRIPTION as Remark, '' as LDAPGroup, '' as ForceLDAPAssign, GROUPTYPE , 'dox' as TypeName,NULL  FROM ISH_DOX.Groups) as groups" & vbCrLf
                ' With a DOX area id, only DOX groups linked to that area by SEC_ASSIGN XId 3
                ' (area in id1, group in id2) are kept. The id is placed in quotes in the SQL
                ' text.
                If DoxBereichID <> "" Then
                    QStr &= "where ID in (select id2 from ISH_DOX.SEC_ASSIGN where XID=3 and id1='" & DoxBereichID & "') and TypeName = 'dox'" & vbCrLf
                End If
                QStr &= ") as xxx order by name" & vbCrLf
                ' Both kinds of group carry the name ixgroup. UpdateRow and InsertRow switch to
                ' ISH_DOX.Groups when TypeName is not 'ix'.
                TableName = "ixgroup"
            Case "Rechte"
                QStr = "select * from T_RKVVSecPolicy"
                QStr &= " order by ProvidedName"
                TableName = "T_RKVVSecPolicy"
            Case "DOXGruppen"
                QStr = "SELECT * FROM ISH_DOX.Groups"
                TableName = "ISH_DOX.Groups"
            Case "Anwendungsbereiche"
                QStr = "SELECT * FROM ISH_DOX.APPSPACES"
                TableName = "ISH_DOX.APPSPACES"
            Case "Commands"
                QStr = "SELECT * FROM ISH_DOX.COMMAND"
                TableName = "ISH_DOX.COMMAND"
            Case "Elementvorlagen"
                QStr = "SELECT * FROM ISH_DOX.TYPES ORDER BY TYPEID"
                TableName = "ISH_DOX.TYPES"
            Case "ATVBereiche"
                QStr = "SELECT * FROM ATV_Bereich ORDER BY Name"
                TableName = "ATV_Bereich"
            Case "DocumentViewerKeys"
                ' DoxBereichID must be a GUID string here. New Guid raises FormatException
                ' otherwise, and this happens outside the Try further down.
                tTbl = DBLayerDOX.GetAppSpaceTypeEdits(Database.m_DataSource, New Guid(DoxBereichID))

                Dim tr As DataRow
                For Each tr In tTbl.Rows
                    If tr("KEY") = Id Then
                        tr.Delete()
                    End If
                Next

                ' A Checked column defaulting to False is appended so this table matches the other
                ' grid tables. Because the table now has columns, the query step after the Select
                ' is skipped for this Type.
                Dim newcol As DataColumn = New DataColumn("Checked", GetType(Boolean))

                newcol.DefaultValue = False

                tTbl.Columns.Add(newcol)

            Case Else
                ' With an empty Id no link case runs and QStr stays empty.
                If Not Id = "" Then
                    ' The first character is a prefix and is cut off before matching. For 'AGr2Us'
                    ' the code matched is 'Gr2Us'.
                    Select Case Microsoft.VisualBasic.Right(Type, Type.Length - 1)
                        ' Groups with one of the five ix prefixes that user Id is not yet a member
                        ' of, judged by XId 1 links with the user in Id1.
                        Case "Gr2Us"
                            '"Einer Gruppe alle Benutzer zuweisen" bzw. Multiselect in Gruppendetails
                            QStr = "select *, Convert(bit,'0') as Checked from ixgroup where Id not in (select gr.id from ixXTab as Xtab left join ixGroup as gr on gr.Id=Xtab.Id2 where Xtab.Id1=" & Id & " and Xtab.XId=1 and gr.id is not null)"
                            QStr &= " and LEFT(Name,2) in ('LG','KG','OG','CG','SG')"
                            QStr &= " order by rtrim(ltrim(SUBSTRING(Name,3,LEN(Name)-2)))"

                        ' Rights not yet linked to group Id by XId 9 (group in Id1, right in Id2).
                        ' Only the columns the detail grid needs are selected.
                        Case "Ri2Gr"
                            '"Einem Recht alle Gruppen zuweisen" bzw. Multiselect in Rechtedetails
                            QStr = "select Id, Description, Convert(bit,'0') as Checked, ProvidedName, AllowRead, AllowWrite, GroupLevel from T_RKVVSecPolicy where Id not in (select ri.id from ixXTab as Xtab left join T_RKVVSecPolicy as ri on ri.id=Xtab.Id2 where Xtab.Id1=" & Id & " and Xtab.XId=9 and ri.id is not null)"
                            QStr &= " order by Description"

                        ' Users not yet in group Id. The sub-query takes the users of XId 1 rows
                        ' whose Id2 is the group.
                        Case "Us2Gr"
                            '"Einem Benutzer alle Gruppen zuweisen" bzw. Multiselect in Benutzerdetails
                            QStr = "select *, Convert(bit,'0') as Checked from ixuser where Id not in (select us.id from ixxtab as xtab left join ixuser as us on us.id=xtab.id1 where xtab.id2=" & Id & " and xtab.xid=1 and us.id is not null)"
                            QStr &= " order by Name"

                        ' Groups that do not yet hold right Id. Together, the two prefix filters
                        ' leave only KG and CG groups.
                        Case "Gr2Ri"
                            '"Einer Gruppe alle Rechte zuweisen" bzw. Multiselect in Gruppendetails
                            QStr = "select *, Convert(bit,'0') as Checked from ixgroup where Id not in (select gr.id from ixxtab as xtab left join ixgroup as gr on gr.id=xtab.id1 where xtab.id2=" & Id & " and xtab.xid=9 and gr.id is not null) and left(Name,2) in ('KG','CG') "
                            QStr &= " and LEFT(Name,2) in ('LG','KG','OG','CG','SG')"
                            QStr &= " order by rtrim(ltrim(SUBSTRING(Name,3,LEN(Name)-2)))"

                        ' DOX groups that user Id is not in, by SEC_ASSIGN XId 1 with the user in
                        ' Id1 and the group in Id2.
                        Case "DOXGr2Us" '"Einer DOX-Gruppe alle Benutzer zuordnen"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ISH_DOX.GROUPS" & vbCrLf
                            QStr &= "WHERE ID not in" & vbCrLf
                            QStr &= "(SELECT gr.ID FROM ISH_DOX.SEC_ASSIGN as sec" & vbCrLf
                            QStr &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.ID=sec.Id2" & vbCrLf
                            QStr &= "WHERE sec.Id1=" & Id & " and sec.XID=1 and gr.id is not null)" & vbCrLf
                            QStr &= "order by NAME"
                        ' Users not in DOX group Id. This is the same XId 1 link read from the
                        ' group side.
                        Case "Us2DOXGr" '"Einem Benutzer alle DOX-Gruppen zuordnen"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ixuser" & vbCrLf
                            QStr &= "WHERE Id not in" & vbCrLf
                            QStr &= "(SELECT us.Id from ISH_DOX.SEC_ASSIGN as sec" & vbCrLf
                            QStr &= "LEFT JOIN ixuser as us on us.Id=sec.Id1" & vbCrLf
                            QStr &= "WHERE sec.Id2=" & Id & " and sec.XID=1 and us.id is not null)" & vbCrLf
                            QStr &= "order by name"
                        ' Areas not linked to DOX group Id by XId 3, where the area UID sits in
                        ' Id1.
                        Case "App2DOXGr" '"Einer DOX-Anwednungsbereich alle DOX-Gruppen zuordnen"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ISH_DOX.APPSPACES" & vbCrLf
                            QStr &= "WHERE APPSPACE_UID not in" & vbCrLf
                            QStr &= "(SELECT app.APPSPACE_UID from ISH_DOX.SEC_ASSIGN as ass" & vbCrLf
                            QStr &= "LEFT JOIN ISH_DOX.APPSPACES as app on app.APPSPACE_UID=ass.Id1" & vbCrLf
                            QStr &= "WHERE ass.Id2=" & Id & " and ass.XID = 3 and app.APPSPACE_UID is not null)" & vbCrLf
                            QStr &= "order by name"
                        ' Commands not linked to DOX group Id by XId 2, where the command sits in
                        ' Id1 and the group in Id2.
                        Case "Cm2DOXGr" '"Einem DOX-Kommando alle DOX-Gruppen zuordnen"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ISH_DOX.COMMAND" & vbCrLf
                            QStr &= "WHERE ID not in" & vbCrLf
                            QStr &= "(SELECT cm.ID from ISH_DOX.SEC_ASSIGN as sec" & vbCrLf
                            QStr &= "LEFT JOIN ISH_DOX.COMMAND as cm on cm.ID=sec.Id1" & vbCrLf
                            QStr &= "WHERE sec.Id2=" & Id & " and sec.XID=2 and cm.ID is not null)" & vbCrLf
                            QStr &= "order by name"

                        ' Id is an area UID here, so it is quoted. The result is the DOX groups
                        ' not yet linked to that area by XId 3.
                        Case "DOXGr2App" '"Einer DOX-Gruppe alle DOX-Anwendungsbereiche zuordnen"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ISH_DOX.GROUPS" & vbCrLf
                            QStr &= "WHERE ID not in" & vbCrLf
                            QStr &= "(SELECT gr.ID from ISH_DOX.SEC_ASSIGN as ass" & vbCrLf
                            QStr &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.ID=ass.Id2" & vbCrLf
                            QStr &= "WHERE ass.Id1='" & Id & "' and ass.XID = 3 and gr.ID is not null)" & vbCrLf
                            QStr &= "order by name"
                        ' DOX groups not linked to command Id by XId 2.
                        Case "DOXGr2Cm" '"Einer DOX-Gruppe alle DOX-Kommando zuordnen"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ISH_DOX.GROUPS" & vbCrLf
                            QStr &= "WHERE ID not in" & vbCrLf
                            QStr &= "(SELECT gr.Id from ISH_DOX.SEC_ASSIGN as sec" & vbCrLf
                            QStr &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.ID=sec.Id2" & vbCrLf
                            QStr &= "WHERE sec.Id1=" & Id & " and sec.XID=2 and gr.ID is not null)" & vbCrLf
                            QStr &= "order by name"

                        ' Lists all LG and CG groups with no link filter. The text contains no
                        ' 'not in', so the D prefix changes nothing here.
                        Case "LGGr2DOXGr"
                            QStr = "SELECT *, Convert(bit,'0') as Checked FROM ixGroup" & vbCrLf
                            QStr &= "WHERE LEFT(Name,2) in ('LG','CG')" & vbCrLf
                            QStr &= "order by rtrim(ltrim(SUBSTRING(Name,3,LEN(Name)-2)))"

                        ' ATV areas not linked to area Id by assign rows of kind Bereich.
                        ' isnull(...,-1) turns assign rows whose key has no area into -1, because
                        ' a NULL inside NOT IN would make the condition match no row at all.
                        Case "Be2ATVBe"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ATV_Bereich" & vbCrLf
                            QStr &= "WHERE ID not in (SELECT isnull(ber.ID,-1) FROM ATV_Bereich_Assign as bas" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & "left join  ATV_Bereich as ber on bas.AssignedKey = ber.ID" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & "where bas.BereichId = " & Id & " and bas.TypeName = '" & ATVBereichAssignedTyp.Bereich.ToString & "')" & vbCrLf
                            QStr &= "order by Sort"

                        ' Same pattern for ATV_Columns, with the assign kind taken from
                        ' ATVBereichAssignedTyp.Column and sorted by ColumnName.
                        Case "Col2ATVBe"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ATV_Columns" & vbCrLf
                            QStr &= "WHERE ID not in (SELECT isnull(col.ID,-1) FROM ATV_Bereich_Assign as bas" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & "left join  ATV_Columns as col on bas.AssignedKey = col.ID" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & "where bas.BereichId = " & Id & " and bas.TypeName = '" & ATVBereichAssignedTyp.Column.ToString & "')" & vbCrLf
                            QStr &= "order by ColumnName"

                        ' Same pattern for categories, with the Kategorie assign kind.
                        Case "Kat2ATVBe"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ATV_Kategorie" & vbCrLf
                            QStr &= "WHERE ID not in (SELECT isnull(kat.ID,-1) FROM ATV_Bereich_Assign as bas" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & " left join  ATV_Kategorie as kat on bas.AssignedKey = kat.ID" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & " where bas.BereichId = " & Id & " and bas.TypeName = '" & ATVBereichAssignedTyp.Kategorie.ToString & "')" & vbCrLf
                            QStr &= "order by Kategorie"

                        ' Same pattern for status entries, keyed by StatusNum instead of ID.
                        Case "St2ATVBe"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ATV_Status" & vbCrLf
                            QStr &= "WHERE StatusNum not in (SELECT isnull(sta.StatusNum,-1) FROM ATV_Bereich_Assign as bas" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "left join  ATV_Status as sta on bas.AssignedKey = sta.StatusNum" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & vbTab & vbTab & "where bas.BereichId = " & Id & " and bas.TypeName = '" & ATVBereichAssignedTyp.Status.ToString & "')" & vbCrLf
                            QStr &= "order by StatusNum"

                        ' Same pattern for orders, with the SubAuftragEdit assign kind, sorted by
                        ' Auftragsnummer.
                        Case "Sau2ATVBe"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from ATV_Auftrag" & vbCrLf
                            QStr &= "WHERE ID not in (SELECT isnull(auf.ID,-1) FROM ATV_Bereich_Assign as bas" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & " left join  ATV_Auftrag as auf on bas.AssignedKey = auf.ID" & vbCrLf
                            QStr &= vbTab & vbTab & vbTab & vbTab & " where bas.BereichId = " & Id & " and bas.TypeName = '" & ATVBereichAssignedTyp.SubAuftragEdit.ToString & "')" & vbCrLf
                            QStr &= "order by Auftragsnummer"

                        ' ixGroups without a Bereich assign row for area Id. Unlike the other ATV
                        ' cases, the sub-query reads GroupId straight from ATV_Bereich_Assign with
                        ' no join.
                        Case "Grp2ATVBe"
                            QStr = "SELECT grp.*, Convert(bit,'0') as Checked from ixGroup as grp" & vbCrLf
                            QStr &= "WHERE grp.Id not in (select GroupId from ATV_Bereich_Assign as bas" & vbCrLf
                            QStr &= "where bas.BereichId = " & Id & " and bas.TypeName = '" & ATVBereichAssignedTyp.Bereich.ToString & "')" & vbCrLf
                            QStr &= "order by grp.Name"

                        ' The derived table tt pairs each type linked to a web-content area
                        ' (SEC_ASSIGN XId 4: type in ID1, area in ID2) with that area's IsDefault
                        ' and SORT. The same derived table is rebuilt inside NOT IN to drop types
                        ' already assigned with kind CreateATV. A type linked to two areas yields
                        ' two rows.
                        Case "TT2ATVBe"
                            QStr = "SELECT *, Convert(bit,'0') as Checked from (SELECT tyapp.TYPE_UID, typ.NAME, apps.IsDefault, apps.SORT FROM ISH_DOX.APPSPACES as apps" & vbCrLf
                            QStr &= "LEFT JOIN (SELECT ID1 as TYPE_UID, ID2 as APPID FROM ISH_DOX.SEC_ASSIGN WHERE XID=4) as tyapp on apps.APPSPACE_UID = tyapp.APPID" & vbCrLf
                            QStr &= "left join ISH_DOX.TYPES as typ on tyapp.TYPE_UID = typ.TYPE_UID" & vbCrLf
                            QStr &= "where apps.WEBCONTENT <> 0 AND tyapp.TYPE_UID is not NULL) as tt" & vbCrLf
                            QStr &= "WHERE tt.TYPE_UID not in (SELECT isnull(ttype.TYPE_UID,-1) FROM ATV_Bereich_Assign as bas" & vbCrLf
                            QStr &= "left join  (SELECT tyapp.TYPE_UID, typ.NAME, apps.IsDefault, apps.SORT FROM ISH_DOX.APPSPACES as apps" & vbCrLf
                            QStr &= "LEFT JOIN (SELECT ID1 as TYPE_UID, ID2 as APPID FROM ISH_DOX.SEC_ASSIGN WHERE XID=4) as tyapp on apps.APPSPACE_UID = tyapp.APPID" & vbCrLf
                            QStr &= "left join ISH_DOX.TYPES as typ on tyapp.TYPE_UID = typ.TYPE_UID" & vbCrLf
                            QStr &= "where apps.WEBCONTENT <> 0 AND tyapp.TYPE_UID is not NULL) as ttype on bas.AssignedKey = ttype.TYPE_UID" & vbCrLf
                            QStr &= "where bas.BereichId = " & Id & " and bas.TypeName = '" & ATVBereichAssignedTyp.CreateATV.ToString & "')" & vbCrLf
                            QStr &= "order by tt.SORT,tt.NAME" & vbCrLf

                        ' ix and DOX groups that user Id does not yet belong to, shaped like the
                        ' Gruppen list with GROUPTYPE -1 for ix groups. ForceLDAPAssign is 0 for
                        ' DOX rows.
                        Case "AllGr2Us" ' "Alle Gruppen den Benutzer zuweisen"
                            QStr = "select [Id],[Name],[Remark],[LDAPGroup],[ForceLDAPAssign],-1 as GROUPTYPE, 'IX' as TypeName, Convert(bit,'0') as Checked from ixgroup where Id not in (select gr.id from ixXTab as Xtab" & vbCrLf
                            QStr &= "left join ixGroup as gr on gr.Id=Xtab.Id2 where Xtab.Id1=  " & Id & " and Xtab.XId=1 and gr.id is not null)" & vbCrLf
                            QStr &= "and LEFT(Name,2) in ('LG','KG','OG','CG','SG')" & vbCrLf
                            QStr &= "union" & vbCrLf
                            QStr &= "SELECT ID,name,DESCRIPTION as Remark,'' as LDAPGroup,0 as ForceLDAPAssign,GROUPTYPE, 'DOX' as TypeName, Convert(bit,'0') as Checked from ISH_DOX.GROUPS" & vbCrLf
                            QStr &= "WHERE ID not in" & vbCrLf
                            QStr &= "(SELECT gr.ID FROM ISH_DOX.SEC_ASSIGN as sec" & vbCrLf
                            QStr &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.ID=sec.Id2" & vbCrLf
                            QStr &= "WHERE sec.Id1=  " & Id & " and sec.XID=1 and gr.id is not null)" & vbCrLf
                    End Select

                    ' A D prefix turns every 'not in' into 'in', so the same query lists the items
                    ' already linked instead of the free ones. Example: 'DGr2Us' returns the
                    ' groups user Id belongs to.
                    If Strings.Left(Type, 1) = "D" Then 'dox
                        QStr = QStr.Replace("not in", "in")
                    End If

                    ' Characters two and three map the link code to a base type, which is used for
                    ' the RZ default and the error message. 'AUs2Gr' becomes User, 'AGr2Us'
                    ' becomes Gruppen and 'ARi2Gr' becomes Rechte, while codes such as 'ADOXGr2Us'
                    ' keep their Type.
                    Select Case Mid(Type, 2, 2)
                        Case "Gr"
                            Type = "Gruppen"
                        Case "Us"
                            Type = "User"
                        Case "Ri"
                            Type = "Rechte"
                    End Select
                End If
        End Select
        Try
            ' Only a table without columns is filled from QStr. The DocumentViewerKeys table
            ' already has columns and is returned as built.
            If tTbl.Columns.Count = 0 Then
                tTbl = m_DataSource.RunQuery(QStr)
                tTbl.TableName = TableName
                If Type = "User" Then
                    ' Rows added to the user grid later start with RZ 0 instead of DBNull.
                    tTbl.Columns("RZ").DefaultValue = 0
                End If
            End If

        Catch ex As Exception
            ' After a caught error, tTbl is still the empty table created at the start.
            MsgBox("Beim Laden der " & Type & " ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return tTbl
    End Function

    ''' <summary>
    ''' Ids of the users in group GroupId (XId 1, group in Id2). On error a message is shown and the
    ''' empty table is returned.
    ''' </summary>
    Public Shared Function GetIdsForGroupChanged(ByVal GroupId As String) As DataTable
        Dim tTbl As New DataTable
        Dim QStr As String = "select distinct Id1 as Id from ixXTab where XId=1 and Id2=" & GroupId
        Try
            tTbl = m_DataSource.RunQuery(QStr)

        Catch ex As Exception
            MsgBox("Beim Filtern ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return tTbl
    End Function

    ''' <summary>
    ''' Finds the items tied to rights whose ProvidedName contains Bereich. Type may be a base name
    ''' or a link code, and characters two and three pick the base as in GetItemsSource. An unknown
    ''' Type leaves QStr empty.
    ''' </summary>
    Public Shared Function GetItemsForBerChanged(ByVal Bereich As String, ByVal Type As String) As DataTable
        'Zu einer Gruppe mit dem entsprechenden Bereich das Ergebnis holen
        Dim tTbl As New DataTable
        Dim QStr As String = ""

        Select Case Mid(Type, 2, 2)
            Case "Gr"
                Type = "Gruppen"
            Case "Us"
                Type = "User"
            Case "Ri"
                Type = "Rechte"
        End Select

        Select Case Type
            Case "User"
                QStr &= "select distinct us.Id from ixXTab as Xtab1"
                QStr &= " left join ixUser as us on us.Id=Xtab1.Id1"
                QStr &= " left join ixXTab as xtab2 on xtab2.Id1=Xtab1.Id2"
                QStr &= " left join T_RKVVSecPolicy as ri on ri.ID=xtab2.Id2"
                ' Users reach rights through their groups: the first link is XId 1 (user to
                ' group), the second XId 9 (group to right). Single quotes in Bereich are doubled,
                ' so a'b becomes a''b, but % and _ in it still act as LIKE wildcards.
                QStr &= " where xtab2.XId=9 and Xtab1.XId=1 and us.Id is not null and ri.ProvidedName like '%" & Replace(Bereich, "'", "''") & "%'"

            Case "Gruppen"
                QStr &= "select distinct gr.ID, rtrim(ltrim(SUBSTRING(gr.Name,3,LEN(gr.Name)-2))) as NAME from ixXTab as Xtab1"
                QStr &= " left join ixGroup as gr on gr.Id=Xtab1.Id1"
                QStr &= " left join T_RKVVSecPolicy as ri on ri.ID=xtab1.Id2"
                ' Groups holding a matching right directly, with the type code cut from the name
                ' as in the Gruppen list.
                QStr &= " where Xtab1.XId=9 and gr.Id is not null and ri.ProvidedName like '%" & Replace(Bereich, "'", "''") & "%'"

            Case "Rechte"
                ' Ids of the matching rights themselves.
                QStr &= "select distinct id from T_RKVVSecPolicy"
                QStr &= " where ProvidedName like '%" & Replace(Bereich, "'", "''") & "%'"
        End Select
        Try
            tTbl = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox("Beim Filtern ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return tTbl
    End Function

    ''' <summary>
    ''' The user's group ids as strings, in ascending order. Only links to groups that still exist
    ''' survive the left join and the null check. There is no Try, so a query error reaches the
    ''' caller.
    ''' </summary>
    Public Shared Function GetGroupIds(ByVal UserId As String) As List(Of String)
        Dim tList As New List(Of String)
        Dim QStr As String = "select gr.id from ixXTab as Xtab left join ixGroup as gr on gr.Id=Xtab.Id2 where Xtab.Id1=" & UserId & " and Xtab.XId=1 and gr.id is not null  order by gr.Id"
        Dim tTbl As DataTable = m_DataSource.RunQuery(QStr)
        For Each Row As DataRow In tTbl.Rows
            tList.Add(CStr(Row(0)))
        Next
        Return tList
    End Function

    ''' <summary>
    ''' DOX group ids linked to the user by SEC_ASSIGN XId 1, not checked against ISH_DOX.GROUPS and
    ''' in no set order. Errors reach the caller.
    ''' </summary>
    Public Shared Function GetDoxGroupIds(ByVal UserId As String) As List(Of String)
        Dim tList As New List(Of String)
        Dim QStr As String = "select id2 from ISH_DOX.SEC_ASSIGN where xid=1 and id1=" & UserId
        Dim tTbl As DataTable = m_DataSource.RunQuery(QStr)
        For Each Row As DataRow In tTbl.Rows
            tList.Add(CStr(Row(0)))
        Next
        Return tList
    End Function

    ''' <summary>
    ''' True when the item has at least one link. Each further check runs only while nothing has
    ''' been found, so a group is checked for rights, then users, then projects. Any other Type
    ''' keeps the empty table and gives False.
    ''' </summary>
    Public Shared Function HasZuweisung(Type As String, id As String) As Boolean
        Dim tTbl As New DataTable
        Select Case Type
            Case "User"
                ' Gr2Us returns both the ix and the DOX groups of the user, so either kind counts.
                tTbl = GetDataTableForRowDetails("Gr2Us", id)
            Case "Gruppen"
                tTbl = GetDataTableForRowDetails("Ri2Gr", id)
                If tTbl.Rows.Count = 0 Then
                    tTbl = GetDataTableForRowDetails("Us2Gr", id)
                End If
                If tTbl.Rows.Count = 0 Then
                    ' GetProjects lists every project; the group's own ones carry an IDZ.
                    tTbl = New DataView(GetProjects(id), "IDZ IS NOT NULL", "", DataViewRowState.CurrentRows).ToTable
                End If

            Case "Rechte"
                ' A right counts as linked when any group holds it.
                tTbl = GetDataTableForRowDetails("Gr2Ri", id)
            Case "DOXGruppen"
                ' A DOX group counts as linked through users, then areas, then commands, each
                ' looked up through DBLayerDOX.
                tTbl = DBLayerDOX.SelectUsersFromGroupID(id)
                If tTbl.Rows.Count = 0 Then
                    tTbl = DBLayerDOX.SelectAppSpacesFromGroupID(id)
                End If
                If tTbl.Rows.Count = 0 Then
                    tTbl = DBLayerDOX.SelectCommandsFromGroupID(id)
                End If
        End Select
        Return tTbl.Rows.Count > 0
    End Function

    ''' <summary>
    ''' Returns the linked items for a detail view, with German captions as column aliases. Type
    ''' names the link seen from the other side: Gr2Us lists the groups of user Id, and Us2Gr lists
    ''' the users of group Id. An unknown Type leaves QStr empty.
    ''' </summary>
    Public Shared Function GetDataTableForRowDetails(ByVal Type As String, ByVal Id As String) As DataTable
        Dim tTbl As New DataTable
        Dim QStr As String = ""
        Select Case Type

            ' ix groups and DOX groups are stacked with UNION ALL, and Typ tells them apart. The
            ' DOX GROUPTYPE number is turned into text: 1 and 2 have names and any other value
            ' gives an empty string. The ORDER BY applies to the whole union.
            Case "Gr2Us"
                QStr = "select gr.id as [ID],gr.Name as [Gruppenname],'IX' as Typ,'' as GROUPTYPE from ixXTab as Xtab" & vbCrLf
                QStr &= "left join ixGroup as gr on gr.Id=Xtab.Id2" & vbCrLf
                QStr &= "where Xtab.Id1= " & Id & " and LEFT(gr.Name,2) in ('LG','KG','OG','CG','SG')and Xtab.XId=1  and gr.Id is not null" & vbCrLf
                QStr &= "UNION ALL" & vbCrLf
                QStr &= "SELECT distinct gr.ID, gr.NAME as [Gruppenname], 'DOX' as Typ,(CASE GROUPTYPE WHEN 1 THEN 'Kombinierte Gruppe' WHEN 2 THEN 'HID-Gruppe' ELSE '' END) as GROUPTYPE from ISH_DOX.SEC_ASSIGN as sec" & vbCrLf
                QStr &= "LEFT JOIN ISH_DOX.GROUPS as gr on gr.Id=sec.Id2" & vbCrLf
                QStr &= "WHERE sec.Id1= " & Id & "  AND sec.XID=1  and gr.Id is not null" & vbCrLf
                QStr &= "ORDER BY gr.Name"

            Case "Ri2Us"
                ' Rights of user Id through all its groups. DISTINCT keeps a right once even when
                ' two groups grant it.
                QStr = "select distinct ri.ID, ri.Description as [Recht], ri.AllowRead as Lesen, ri.AllowWrite as Schreiben, ri.GroupLevel as Gruppenlevel from ixXTab as Xtab left join ixXTab as xtab2 on xtab2.Id1=Xtab.Id2 left join t_rkvvsecpolicy as ri on ri.id=xtab2.id2 where xtab2.XId=9 and ri.ID is not null and xtab.id1=" & Id & " and Xtab.XId=1 order by ri.Description"

            Case "Ri2Gr"
                ' Rights held directly by group Id through XId 9.
                QStr = "select ri.ID, ri.Description as [Recht], ri.AllowRead as Lesen, ri.AllowWrite as Schreiben, ri.GroupLevel as Gruppenlevel from ixXTab as Xtab left join T_RKVVSecPolicy as ri on ri.Id=Xtab.Id2 where ri.id is not null and Xtab.Id1=" & Id & " and Xtab.XId=9 order by ri.Description" ' "Rechte" von Gruppendetails

            Case "Us2Gr"
                ' Members of group Id. Rows whose user has no name are left out.
                QStr = "select us.ID, us.name as [Name], us.[user] as [Loginname], us.[OIDC_Loginname] as [OIDC_Loginname], us.dstnrzk as [Dienststelle], us.[LizenzType] from ixXtab as Xtab left join ixUser as us on us.Id=Xtab.Id1 where us.Id is not null and Xtab.Id2=" & Id & " and Xtab.XId=1 and us.name is not null order by us.name" ' "User" von Gruppendetails

            Case "Gr2Ri"
                ' The prefix filter sits in the join condition, so links to groups with other
                ' prefixes give NULL gr.Id and the WHERE drops them.
                QStr = "select gr.id as [ID],gr.Name as [Gruppenname],gr.Remark as Bezeichnung,'IX' as Typ,'' as GROUPTYPE from ixXTab as Xtab left join ixGroup as gr on gr.id=xtab.id1 and LEFT(gr.Name,2) in ('LG','KG','OG','CG','SG') where gr.Id is not null and Xtab.Id2=" & Id & " and xtab.XId=9 order by rtrim(ltrim(SUBSTRING(gr.Name,3,LEN(gr.Name)-2)))" ' "Gruppen" von Rechtedetails

            Case "Us2Ri"
                ' Users holding right Id through any of their groups, each listed once.
                QStr = "select distinct us.ID,us.name as [Name],us.[user] as [Loginname],us.[OIDC_Loginname] as [OIDC_Loginname], us.dstnrzk as [Dienststelle], us.[LizenzType] from ixXTab as Xtab left join ixXTab as xtab2 on xtab2.Id1=Xtab.Id2 left join ixUser as us on us.id=xtab.id1 where us.id is not null and xtab2.XId=9 and xtab2.id2=" & Id & " and Xtab.XId=1 and us.name is not null order by us.name" '"User" von Rechtedetails

            Case "Ab2Us"
                ' Areas reached from user Id through its DOX groups: SEC_ASSIGN XId 1 (user to
                ' group) is joined on the group to XId 3 (area to group).
                QStr = "SELECT distinct app.APPSPACE_UID, app.NAME as Name from ISH_DOX.APPSPACES as app" & vbCrLf
                QStr &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as appass on appass.Id1=app.APPSPACE_UID" & vbCrLf
                QStr &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec on sec.Id2=appass.Id2" & vbCrLf
                QStr &= "WHERE app.APPSPACE_UID is not null and sec.XID=1 AND appass.XID=3 AND sec.Id1=" & Id & vbCrLf
                QStr &= "ORDER BY app.NAME"

            Case "Cm2Us"
                ' Commands reached the same way, with XId 2 for command to group.
                QStr = "SELECT distinct cm.ID, cm.NAME as Name from ISH_DOX.COMMAND as cm" & vbCrLf
                QStr &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec1 on sec1.Id1=cm.ID" & vbCrLf
                QStr &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as sec2 on sec2.Id2=sec1.Id2" & vbCrLf
                QStr &= "WHERE cm.ID is not null and sec1.XID=2 AND sec2.XID=1 AND sec2.Id1=" & Id & vbCrLf
                QStr &= "ORDER BY cm.NAME"

            Case "Be2Us"
                ' ATV areas with a Bereich assign row whose GroupId equals Id, so Id is a group id
                ' here.
                QStr = "select * from ATV_Bereich" & vbCrLf
                QStr &= "where ID in (" & vbCrLf
                QStr &= "select BereichID from ATV_Bereich_Assign" & vbCrLf
                QStr &= "where id is not null and TypeName = 'Bereich' and GroupId = " & Id & ")" & vbCrLf
                QStr &= "order by Name"

        End Select
        Try
            tTbl = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            ' On error the empty table from the start is returned after the message.
            MsgBox("Beim Laden der Details ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
        Return tTbl
    End Function

    ''' <summary>
    ''' Gives UserId every group link that CopyUserId has, in ixxtab and in ISH_DOX.SEC_ASSIGN,
    ''' using XId 1 in both. The left join to x2 keeps only links the target lacks, so running it
    ''' twice adds nothing the second time.
    ''' </summary>
    Public Shared Sub CopyToUserAssigns(ByVal UserId As String, ByVal CopyUserId As String)
        Try
            ' Both INSERTs are sent as one batch between BeginTransaction and CommitTransaction.
            ' Any exception leads to RollbackTransaction before the message is shown.
            m_DataSource.BeginTransaction()

            Dim QStr As String = "INSERT INTO ixxtab (id1,id2,xid)" & vbCrLf
            QStr &= "SELECT @userid,x1.id2,1" & vbCrLf
            QStr &= "FROM ixxtab as x1" & vbCrLf
            QStr &= "LEFT JOIN ixxtab as x2 on @userid = x2.id1 and x1.id2 = x2.id2 and x1.xid = x2.xid" & vbCrLf
            QStr &= "WHERE x1.id1 = @copyuserid and x1.xid=1 and x2.AUTO_ID is NULL" & vbCrLf & vbCrLf
            QStr &= "INSERT INTO ISH_DOX.SEC_ASSIGN (id1,id2,xid)" & vbCrLf
            QStr &= "SELECT @userid,x1.id2,1" & vbCrLf
            QStr &= "FROM ISH_DOX.SEC_ASSIGN as x1" & vbCrLf
            QStr &= "LEFT JOIN ISH_DOX.SEC_ASSIGN as x2 on @userid = x2.id1 and x1.id2 = x2.id2 and x1.xid = x2.xid" & vbCrLf
            QStr &= "WHERE x1.id1 = @copyuserid and x1.xid=1 and x2.ID is NULL"

            ' Both ids travel as parameters and are not pasted into the SQL text.
            Dim tParams As New List(Of DbParameter)
            tParams.Add(m_DataSource.GetNewParameter("@userid", UserId))
            tParams.Add(m_DataSource.GetNewParameter("@copyuserid", CopyUserId))

            m_DataSource.ExcecuteNonQuery(QStr, tParams.ToArray)

            m_DataSource.CommitTransaction

        Catch ex As Exception
            m_DataSource.RollbackTransaction()
            MsgBox("Beim Kopieren der Zuweisungen ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' The first letter of Type picks the statement: A inserts the link, and D deletes every row
    ''' with the same Id1, Id2 and XId, duplicates included. Any other letter leaves QStr empty.
    ''' </summary>
    Public Shared Sub AddOrDelZuweisung(ByVal Type As String, ByVal Id1 As String, ByVal Id2 As String, ByVal Xid As String)
        Dim QStr As String = ""
        Dim Params As New List(Of DbParameter)
        Dim Action As String = ""
        Select Case Strings.Left(Type, 1)
            Case "A"
                QStr = "insert into ixxtab (id1,id2,xid) values (@Id1,@Id2,@XId)"
                Action = "Hinzufügen"
            Case "D"
                QStr = "delete from ixxtab where id1=@Id1 and id2=@Id2 and xid=@XId"
                Action = "Entfernen"
        End Select
        Params.Add(m_DataSource.GetNewParameter("Id1", Id1))
        Params.Add(m_DataSource.GetNewParameter("Id2", Id2))
        Params.Add(m_DataSource.GetNewParameter("XId", Xid))
        Try
            m_DataSource.ExcecuteNonQuery(QStr, Params.ToArray)
        Catch ex As Exception
            MsgBox("Beim " & Action & " einer Zuweisung ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Same A/D rule as AddOrDelZuweisung, applied to ISH_DOX.SEC_ASSIGN.
    ''' </summary>
    Public Shared Sub AddOrDelDoxGroupZuweisung(ByVal Type As String, ByVal Id1 As String, ByVal Id2 As String)
        'Zuweisungen für DoxGruppen haben  immer XId 1
        Dim QStr As String = ""
        Dim Params As New List(Of DbParameter)
        Dim Action As String = ""
        Select Case Strings.Left(Type, 1)
            Case "A"
                QStr = "insert into ISH_DOX.SEC_ASSIGN (id1,id2,xid) values (@Id1,@Id2,@XId)"
                Action = "Hinzufügen"
            Case "D"
                QStr = "delete from ISH_DOX.SEC_ASSIGN where id1=@Id1 and id2=@Id2 and xid=@XId"
                Action = "Entfernen"
        End Select
        Params.Add(m_DataSource.GetNewParameter("Id1", Id1))
        Params.Add(m_DataSource.GetNewParameter("Id2", Id2))
        Params.Add(m_DataSource.GetNewParameter("XId", 1))
        Try
            m_DataSource.ExcecuteNonQuery(QStr, Params.ToArray)
        Catch ex As Exception
            MsgBox("Beim " & Action & " einer Zuweisung ist ein Fehler aufgetreten!" & vbCr & ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one grid row back, keyed by its ID column. The target is the table name set by
    ''' GetItemsSource. ixgroup rows are split by TypeName into ixgroup and ISH_DOX.Groups, and all
    ''' other tables get one SET entry per writable column. Errors are rethrown wrapped, so the
    ''' caller must catch them.
    ''' </summary>
    Public Shared Sub UpdateRow(ByVal Row As DataRow)
        Dim TableName As String = Row.Table.TableName
        Dim QStr As String = "UPDATE " & TableName & " SET "
        Dim Params As New List(Of DbParameter)
        Dim cntFields As Integer = 0

        If TableName = "ixgroup" Then
            If Row("TypeName") = "ix" Then
                ' The stored name is rebuilt from the split grid columns, so Typ 'LG' and Name
                ' 'Nord' are saved as 'LG Nord'.
                QStr &= "[Name]=@GroupName, "
                QStr &= "[Remark]=@GroupRemark, "
                QStr &= "[LDAPGroup]=@GroupLDAPGroup, "
                Params.Add(m_DataSource.GetNewParameter("@GroupName", Row("Typ") & " " & Row("Name")))
                Params.Add(m_DataSource.GetNewParameter("@GroupRemark", Row("Remark").ToString))
                Params.Add(m_DataSource.GetNewParameter("@GroupLDAPGroup", Row("LDAPGroup").ToString))
                ' ForceLDAPAssign is written inline as 1 or 0. CBool raises InvalidCastException
                ' if the cell is DBNull.
                QStr &= "[ForceLDAPAssign]=" & If(CBool(Row("ForceLDAPAssign")), 1, 0) & ", "
                Dim ExcludeWeb As Boolean = False
                ' A DBNull ExcludeWeb counts as False and is written as 0.
                If Not IsDBNull(Row("ExcludeWeb")) Then
                    ExcludeWeb = Row("ExcludeWeb")
                End If
                QStr &= "[ExcludeWeb]=" & If(ExcludeWeb, 1, 0)
            Else
                ' Non-ix rows belong to ISH_DOX.Groups, so the statement is restarted for that
                ' table. GROUPTYPE is placed in the SQL text unquoted.
                TableName = "ISH_DOX.Groups"
                QStr = "UPDATE " & TableName & " SET "
                QStr &= "[Name]=@GroupName, "
                QStr &= "[DESCRIPTION]=@GroupRemark, "
                Params.Add(m_DataSource.GetNewParameter("@GroupName", Row("Name").ToString))
                Params.Add(m_DataSource.GetNewParameter("@GroupRemark", Row("Remark").ToString))
                QStr &= "[GROUPTYPE]=" & Row("GROUPTYPE")
            End If
        Else
            ' Generic case. Each column passing the filters below becomes '[Name]=@NAME'. DateTime
            ' columns are skipped except PasswordExpireDate, and virtual columns, the computed
            ' grid columns (Ident, EventId, Checked, PasswordSet and the four counts) and ID are
            ' left out of SET.
            For Each col As DataColumn In Row.Table.Columns
                If Not IsVirtualColumn(col.ColumnName) Then
                    If col.DataType IsNot GetType(DateTime) OrElse col.ColumnName.ToLower = "passwordexpiredate" Then
                        If col.ColumnName.ToLower <> "ident" AndAlso col.ColumnName.ToLower <> "eventid" AndAlso col.ColumnName.ToLower <> "checked" AndAlso col.ColumnName.ToString.ToLower <> "passwordset" Then
                            If col.ColumnName.ToUpper <> "ID" AndAlso col.ColumnName.ToUpper <> "GROUPSGES" AndAlso col.ColumnName.ToUpper <> "RIGHTSGES" AndAlso col.ColumnName.ToUpper <> "RIGHTSWRITE" AndAlso col.ColumnName.ToUpper <> "LIEGGES" Then
                                ' Parameter names are the upper-case column name without hyphens,
                                ' so IT-Koordinator becomes @ITKOORDINATOR. The second loop below
                                ' must build the same names.
                                QStr &= "[" & col.ColumnName & "]=" & "@" & col.ColumnName.ToUpper.Replace("-", "") & ", "
                            End If
                            cntFields += 1
                        End If
                    End If
                End If
            Next
        End If

        ' The second pass supplies the values, including ID for the WHERE clause. It adds a
        ' parameter for every non-virtual, non-DateTime column and for PasswordExpireDate, even
        ' for columns that are not in the SET list.
        For Each col As DataColumn In Row.Table.Columns
            If Not IsVirtualColumn(col.ColumnName) Then
                If col.DataType Is GetType(DateTime) AndAlso col.ColumnName.ToLower = "passwordexpiredate" Then
                    Params.Add(m_DataSource.GetNewParameter(col.ColumnName.ToUpper.Replace("-", ""), Row(col.ColumnName)))

                ElseIf col.DataType IsNot GetType(DateTime) Then

                    ' LizenzType and Mandant_ID keep DBNull so the database receives NULL, because
                    ' ToString would turn DBNull into an empty string. Their combo tables offer
                    ' DBNull as the no-choice entry.
                    If col.ColumnName.ToLower = "lizenztype" OrElse col.ColumnName.ToLower = "mandant_id" Then
                        If IsDBNull(Row(col.ColumnName)) Then
                            Params.Add(m_DataSource.GetNewParameter(col.ColumnName.ToUpper.Replace("-", ""), Row(col.ColumnName)))
                            Continue For

                        End If
                    End If
                    ' Other values are sent as trimmed strings, whatever their column type.
                    Params.Add(m_DataSource.GetNewParameter(col.ColumnName.ToUpper.Replace("-", ""), Row(col.ColumnName).ToString.Trim))
                End If
            End If

        Next

        ' Removes the trailing ', ' left by the last SET entry.
        QStr = QStr.TrimEnd(",", " ")
        QStr &= " WHERE [ID]=@ID"
        Try
            m_DataSource.ExcecuteNonQuery(QStr, Params.ToArray)
        Catch ex As Exception
            ' The original error stays available as InnerException.
            Throw New Exception("Fehler beim Speichern", ex)
        End Try
    End Sub

    Public Shared Sub InsertRow(ByVal Row As DataRow)
        Dim TableName As String = Row.Table.TableName

        Dim QStr As String = "INSERT INTO " & TableName & " (@Fields) Values (@Values)"
        Dim Params As New List(Of DbParameter)
        Dim FieldsToInsert As String = ""
        Dim ValueList As String = ""

        ' ISH_DOX.Groups rows get MAX(ID)+1, so an empty table starts at 1. The value is also
        ' written into the row, where the caller can read it.
        If TableName = "ISH_DOX.Groups" Then
            Dim tID = m_DataSource.GetValue("SELECT ISNULL(MAX(ID),0)+1 FROM ISH_DOX.GROUPS")
            Row.Item("ID") = tID
        End If

        If TableName = "ixgroup" Then
            ' ix groups: Name is rebuilt as Typ, a space and Name, ForceLDAPAssign starts at 0,
            ' and ID is not in the column list.
            If Row("TypeName") = "ix" Then
                FieldsToInsert = "[Name],[Remark],[ForceLDAPAssign],"
                ValueList = "@GroupName,@GroupRemark,0,"
                Params.Add(m_DataSource.GetNewParameter("@GroupName", Row("Typ") & " " & Row("Name")))
                Params.Add(m_DataSource.GetNewParameter("@GroupRemark", Row("Remark").ToString))
            Else
                ' DOX rows from the merged group list also get MAX(ID)+1 and go to ISH_DOX.Groups.
                ' ID and GROUPTYPE are pasted as text, and a DBNull GROUPTYPE is written as 0.
                Dim tID = m_DataSource.GetValue("SELECT ISNULL(MAX(ID),0)+1 FROM ISH_DOX.GROUPS")
                Row.Item("ID") = tID
                TableName = "ISH_DOX.Groups"
                QStr = "INSERT INTO " & TableName & " (@Fields) Values (@Values)"
                FieldsToInsert = "[ID],[Name],[DESCRIPTION],[GROUPTYPE]"
                ValueList = Row("ID") & ",@GroupName,@GroupRemark," & If(IsDBNull(Row("GROUPTYPE")), 0, Row("GROUPTYPE"))
                Params.Add(m_DataSource.GetNewParameter("@GroupName", Row("Name").ToString))
                Params.Add(m_DataSource.GetNewParameter("@GroupRemark", Row("Remark").ToString))
            End If
        Else

            ' Generic case. Each column that passes the filters adds a field, a value marker and a
            ' parameter in the same order.
            For Each col As DataColumn In Row.Table.Columns

                If Not IsVirtualColumn(col.ColumnName) AndAlso col.ColumnName <> "PasswordSet" Then
                    ' ID is skipped unless the table is ISH_DOX.Groups, where the ID set above is
                    ' inserted.
                    If col.ColumnName.ToUpper <> "ID" OrElse TableName = "ISH_DOX.Groups" Then
                        If col.ColumnName.ToLower <> "ident" AndAlso col.ColumnName.ToLower <> "eventid" AndAlso col.ColumnName.ToLower <> "checked" AndAlso col.ColumnName.ToLower <> "rightsges" AndAlso col.ColumnName.ToLower <> "rightswrite" AndAlso col.ColumnName.ToLower <> "liegges" AndAlso col.ColumnName.ToLower <> "groupsges" Then
                            FieldsToInsert &= "[" & col.ColumnName & "], "
                            ValueList &= "@" & col.ColumnName.ToUpper.Replace("-", "") & ", "
                            ' New rights always get GID 999, whatever the row holds.
                            If col.ColumnName = "GID" AndAlso TableName = "T_RKVVSecPolicy" Then
                                Params.Add(m_DataSource.GetNewParameter(col.ColumnName.ToUpper, "999"))
                            ElseIf col.DataType Is GetType(Boolean) AndAlso Row(col.ColumnName) Is DBNull.Value Then
                                Params.Add(m_DataSource.GetNewParameter(col.ColumnName.ToUpper, False))
                            Else

                                ' As in UpdateRow, these two columns pass DBNull on as NULL
                                ' instead of an empty string.
                                If col.ColumnName.ToLower = "lizenztype" OrElse col.ColumnName.ToLower = "mandant_id" Then
                                    If IsDBNull(Row(col.ColumnName)) Then
                                        Params.Add(m_DataSource.GetNewParameter(col.ColumnName.ToUpper.Replace("-", ""), Row(col.ColumnName)))
                                        Continue For

                                    End If
                                End If
                                Params.Add(m_DataSource.GetNewParameter(col.ColumnName.ToUpper.Replace("-", ""), Row(col.ColumnName).ToString.Trim))
                            End If
                        End If
                    End If
                End If

            Next
        End If
        ' Drops the trailing ', ' of both lists before they replace the markers.
        FieldsToInsert = FieldsToInsert.TrimEnd(",", " ")
        ValueList = ValueList.TrimEnd(",", " ")
        QStr = QStr.Replace("@Fields", FieldsToInsert).Replace("@Values", ValueList)
        Try
            m_DataSource.ExcecuteNonQuery(QStr, Params.ToArray)
        Catch ex As Exception
            ' The original error stays available as InnerException.
            Throw New Exception("Fehler beim Speichern", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Column names listed here are never written by UpdateRow or InsertRow. Array.Contains matches
    ''' exactly and case-sensitively, so 'pnrexists' would not count as virtual.
    ''' </summary>
    Public Shared Function IsVirtualColumn(ColName As String) As Boolean
        Dim tArr() As String = {"LoginsLast7Days", "LoginsLast30Days", "LoginsLast365Days", "IsSGAdmin", "HasTicketrecht", "HasAuftragsrecht", "EqualWithPersonen", "PNRExists", "ExistsInT_FMS_Person"}
        Dim IsVirtual As Boolean = False
        If tArr.Contains(ColName) Then
            IsVirtual = True
        End If
        Return IsVirtual
    End Function

    ''' <summary>
    ''' Builds the choice list for a combo box column. Known bindings get special tables. Any other
    ''' binding lists the distinct trimmed values of that column in Tablename, with both names
    ''' pasted into the SQL.
    ''' </summary>
    Public Shared Function GetDataTableForCmbColumn(ByVal Binding As String, ByVal Tablename As String) As DataTable

        Select Case Binding
            Case "DSTNRZK"
                Return GetDienststellen()
            Case "GROUPTYPE"
                Dim tDt As New DataTable
                tDt.Columns.Add("ID", GetType(Integer))
                tDt.Columns.Add("GROUPTYPE", GetType(String))
                ' Only types 1 and 2 are offered, the same two that GetDataTableForRowDetails
                ' turns into text.
                tDt.Rows.Add({1, "Kombinierte Gruppe"})
                tDt.Rows.Add({2, "HID-Gruppe"})
                tDt.AcceptChanges()
                Return tDt
            Case "EditID"
                Dim tQstr As String = "select ID,ISNULL(Name,'Leer') as Name from ATV_Edit"
                Dim tDt = m_DataSource.RunQuery(tQstr)
                ' An extra row with ID 0 stands for no assignment.
                tDt.Rows.Add({0, "keine Zuweisung"})
                tDt.AcceptChanges()
                Return tDt
            Case "LizenzType"
                Dim tDt As New DataTable
                tDt.Columns.Add("Display")
                tDt.Columns.Add("LizenzType")
                ' Each enum name is both label and stored value, except Leer, whose row stores
                ' DBNull and shows 'Bitte wählen'. UpdateRow and InsertRow pass that DBNull on as
                ' NULL.
                For Each name As String In [Enum].GetNames(GetType(Lizenzen))
                    Select Case name
                        Case Lizenzen.Leer.ToString()
                            tDt.Rows.Add({"Bitte wählen", DBNull.Value})
                        Case Else
                            tDt.Rows.Add({name, name})
                    End Select
                Next
                tDt.AcceptChanges()
                Return tDt
            Case "Mandant_ID"
                Dim tDt As DataTable = GetMandanten()
                Dim tRow = tDt.NewRow
                ' The 'keine Zuweisung' entry has a DBNull id and is placed first.
                tRow.Item("MANDANT_ID") = DBNull.Value
                tRow.Item("Mandant") = "keine Zuweisung"
                tDt.Rows.InsertAt(tRow, 0)
                tDt.AcceptChanges()
                Return tDt

            Case "Status"
                Dim statiTable As DataTable = GetStatusTableForCmbColumn()
                ' AcceptChanges marks the built rows as unchanged, so they are not seen as pending
                ' additions.
                statiTable.AcceptChanges()
                Return statiTable

        End Select

        ' Fallback for any other binding: one row per distinct trimmed value.
        Dim tQstr2 As String = "Select distinct rtrim(ltrim(" & Binding & ")) As " & Binding & " from " & Tablename
        Dim tTbl = m_DataSource.RunQuery(tQstr2)
        Return tTbl

    End Function

    ''' <summary>
    ''' One row per UserStates member, with the numeric value as ID and the member name as text, in
    ''' the order Enum.GetValues returns them.
    ''' </summary>
    Public Shared Function GetStatusTableForCmbColumn() As DataTable
        Dim statiTable As New DataTable("Stati")
        statiTable.Columns.Add("ID", GetType(Integer))
        statiTable.Columns.Add("Status", GetType(String))

        For Each iStatus As Integer In [Enum].GetValues(GetType(UserStates))
            statiTable.Rows.Add({iStatus, [Enum].GetName(GetType(UserStates), iStatus)})
        Next

        statiTable.AcceptChanges()

        Return statiTable

    End Function

    Public Shared Function GetMandanten() As DataTable
        ' Mandant names are aliased to Mandant, the column GetDataTableForCmbColumn fills for its
        ' empty entry.
        Dim QStr As String = "Select MANDANT_ID,MANDANT_NAME as Mandant from T_FM_MANDANT ORDER BY MANDANT_NAME"
        Dim tTbl = m_DataSource.RunQuery(QStr)
        Return tTbl
    End Function

    Public Shared Function GetLastUserId() As Integer
        Dim tVal As Integer
        ' Highest id currently in ixuser, converted with CInt.
        Dim Qstr As String = "Select max(id) from ixuser"
        tVal = CInt(m_DataSource.GetValue(Qstr, 0))
        Return tVal
    End Function

    Public Shared Function GetLastGroupId(ByVal type As String) As Integer
        Dim tVal As Integer
        Dim Qstr As String = ""
        ' The type is compared in lower case. Values other than dox and ix leave the query empty.
        Select Case type.ToLower
            Case "dox"
                Qstr = "Select max(id) from ISH_DOX.Groups"
            Case "ix"
                Qstr = "Select max(id) from ixgroup"
        End Select
        tVal = CInt(m_DataSource.GetValue(Qstr, 0))
        Return tVal
    End Function

    Public Shared Function GetLastATVBereichID() As Integer
        Dim tVal As Integer
        ' Highest id currently in ATV_Bereich.
        Dim Qstr As String = "Select max(id) from ATV_Bereich"
        tVal = CInt(m_DataSource.GetValue(Qstr, 0))
        Return tVal
    End Function


    Public Shared Function GetLastRightId() As Integer
        Dim tVal As Integer
        ' Highest right id. Unlike the other three, no second argument is passed to GetValue.
        Dim Qstr As String = "Select max(ID) FROM T_RKVVSecPolicy"
        tVal = CInt(m_DataSource.GetValue(Qstr))
        Return tVal
    End Function

    ''' <summary>
    ''' Deletes an item and then its link rows, one statement at a time in list order with no
    ''' transaction. If a statement throws, the ones after it do not run and the earlier ones stay
    ''' done. An unknown Type deletes nothing.
    ''' </summary>
    Public Shared Sub DeleteItem(ByVal Id As String, ByVal Type As String)
        Dim QList As New List(Of String)

        Select Case Type
            Case "User"
                QList.Add("DELETE from ixUser where id= " & Id)
                ' A user's group links have the user in id1 with XId 1.
                QList.Add("DELETE from ixxTab where id1=" & Id & " And xid=1")
            Case "Gruppen"
                QList.Add("DELETE from ixGroup where id=" & Id)
                ' A group loses its user links (group in id2, XId 1), its right links (group in
                ' id1, XId 9) and its project links (group in id2, XId 4).
                QList.Add("DELETE from ixxTab where id2=" & Id & " And xid=1")
                QList.Add("DELETE from ixxTab where id1=" & Id & " And xid=9")
                QList.Add("DELETE from ixxTab where id2=" & Id & " And xid=4")
            Case "Rechte"
                QList.Add("DELETE from T_RKVVSecPolicy where id=" & Id)
                ' A right's group links have the right in id2 with XId 9.
                QList.Add("DELETE from ixxTab where id2=" & Id & " And xid=9")
            Case "DOXGruppen"
                QList.Add("DELETE from ISH_DOX.Groups where id=" & Id)
                ' Removes DOX group links in id2 for XIds 1 to 3, and rows naming the group in id1
                ' for XIds 100, 110, 120 and 130. The id is quoted here.
                QList.Add("DELETE from ISH_DOX.SEC_ASSIGN WHERE XID In (1,2,3) And id2 = '" & Id & "'")
                QList.Add("DELETE from ISH_DOX.SEC_ASSIGN WHERE XID in (100,110,120,130) and id1 = '" & Id & "'")
            Case "ATVBereiche"
                ' Only the area row is removed. Its ATV_Bereich_Assign rows are not touched.
                QList.Add("DELETE from ATV_Bereich where id=" & Id)
        End Select

        For Each QStr As String In QList
            m_DataSource.ExcecuteNonQuery(QStr)
        Next
    End Sub

    Public Shared Function GetDienststellen() As DataTable
        'gerade nur Leerzeichen abschneiden.....nicht gut!!!!
        Dim QStr As String = "select rtrim(ltrim(DSTNRZK)) as DSTNRZK from T_FMS_Person union select rtrim(ltrim(DSTNRZK)) as DSTNRZK from ixuser where RTRIM(ltrim(DSTNRZK)) is not null and RTRIM(ltrim(DSTNRZK))<>'' order by DSTNRZK"
        Dim tTbl = m_DataSource.RunQuery(QStr)
        Return tTbl
    End Function

    ''' <summary>
    ''' Name receives IDENT. PNR is left-padded to seven characters and cut to its last seven, so
    ''' '123' becomes '0000123'. If no person matches, a message is shown and both ByRef values keep
    ''' what the caller passed.
    ''' </summary>
    Public Shared Sub GetValuesFromT_FMS_PERSON(ByVal PNR As String, ByRef Name As String, ByRef DSTNRZK As String)
        Dim QStr As String = "SELECT IDENT,DSTNRZK FROM T_FMS_PERSON WHERE PNR='" & Replace(Right("0000000" & PNR, 7), "'", "''") & "'"
        Dim Tbl As DataTable = m_DataSource.RunQuery(QStr)
        If Tbl.Rows.Count > 0 Then
            Name = Trim(Tbl.Rows(0)("IDENT").ToString)
            DSTNRZK = Trim(Tbl.Rows(0)("DSTNRZK").ToString)
        Else
            MsgBox("Der Benutzer wurde nicht gefunden!", MsgBoxStyle.Exclamation, "von Personaldaten...")
        End If
    End Sub

    Public Shared Function GetT_FMS_PERSON() As DataTable
        ' Only persons that also have an ixuser row. The three date columns are converted by the
        ' database function dbo.FromX8Date_DDMMYYYY.
        Dim QStr As String = "SELECT PNR, IDENT, dbo.FromX8Date_DDMMYYYY(PENSDT) as PENSDT, dbo.FromX8Date_DDMMYYYY(AUSDAT) as AUSDAT, dbo.FromX8Date_DDMMYYYY(ABWBIS) as ABWBIS" & vbCrLf
        QStr &= "FROM T_FMS_PERSON" & vbCrLf
        QStr &= "WHERE PNR IN (select pnr from ixUser)"
        Return m_DataSource.RunQuery(QStr)
    End Function

    Public Shared Function GetDomains() As DataTable
        ' Takes each login up to and including its first backslash. SUBSTRING with start 0 yields
        ' one character fewer than its length, so for 'DOM\x' charindex is 4, the length 5, and
        ' the result 'DOM\'. Logins without a backslash give an empty string.
        Dim QStr As String = "select distinct case when charindex('\',[user])>0 then substring([user],0,charindex('\',[user])+1) else '' end as domain from ixuser"
        Return m_DataSource.RunQuery(QStr)
    End Function

    Public Shared Function GetEmailFromPNR(ByVal PNR As String) As String
        'von Personendaten aus Aufrug erstellen
        Dim QStr As String = "select email from T_telvz_vwMitarbeiterErw where Right('0000000' + convert(varchar,id),7)='" & Replace(Right("0000000" & PNR, 7), "'", "''") & "'"
        ' Appending an empty string turns a missing result into text, so an unknown person gives
        ' an empty string and the message below.
        Dim tEmail As String = Trim(m_DataSource.GetValue(QStr) & "")
        If tEmail = "" Then
            MsgBox("Der Benutzer """ & PNR & """ wurde nicht gefunden!", MsgBoxStyle.Exclamation, "von Personaldaten...")
        End If
        Return tEmail
    End Function

    Public Shared Function GetProjects(GId As String) As DataTable
        ' Returns every project. IDZ holds the project id when group GId has an XId 4 link to it
        ' and is NULL otherwise.
        Dim QStr As String = "select * from fmsproject Left Join ( SELECT distinct fmsProject.ID as IDZ FROM fmsProject LEFT JOIN ixXTab ON fmsProject.ID = ixXTab.Id1 WHERE(ixXTab.XId = 4 And Id2 = " & GId & ")) as fmsAssign on fmsproject.id = fmsAssign.idz order by fmsproject.namesort"
        Return m_DataSource.RunQuery(QStr)
    End Function

    Public Shared Function GetProjectsForLiegRights(GId As String) As DataTable
        'only personal depots
        Dim QStr As String = "select * from fmsproject Left Join ( SELECT distinct fmsProject.ID as IDZ FROM fmsProject LEFT JOIN ixXTab ON fmsProject.ID = ixXTab.Id1 WHERE(ixXTab.XId = 4 And Id2 = " & GId & ")) as fmsAssign on fmsproject.id = fmsAssign.idz WHERE IDZ is not NULL AND ClassId in (2,3,10) order by fmsproject.namesort"
        Return m_DataSource.RunQuery(QStr)
    End Function

    Public Shared Function GetProjectsForUser(UId As String) As DataTable
        Dim tGroupIds As String = ""
        Dim QStr As String = ""
        Dim tTbl As DataTable
        ' Collects the user's group ids as a quoted list, so groups 5 and 7 give '5','7'.
        QStr = "select Id2 from ixXTab where Id1=" & UId & " and XId=1"
        tTbl = m_DataSource.RunQuery(QStr)
        For Each Row As DataRow In tTbl.Rows
            tGroupIds &= "'" & Row(0) & "',"
        Next
        ' Drops the last comma of the list.
        If tGroupIds.Length > 0 Then tGroupIds = tGroupIds.Substring(0, tGroupIds.Length - 1)
        'Assigned Projects zu Gruppen des Users
        QStr = "select distinct * from fmsproject Left Join ( SELECT distinct fmsProject.ID as IDZ FROM fmsProject LEFT JOIN ixXTab ON fmsProject.ID = ixXTab.Id1 WHERE(ixXTab.XId = 4 And Id2 in (" & IIf(tGroupIds.Length = 0, "''", tGroupIds) & "))) as fmsAssign on fmsproject.id = fmsAssign.idz order by fmsproject.namesort"
        tTbl = m_DataSource.RunQuery(QStr)

        Return tTbl
    End Function

    Public Shared Function GetAssignedProjectsForUser(UID As Integer) As DataTable
        ' Projects linked to any of the user's groups, limited to six-character numeric RKV keys
        ' other than 999999. Only rkv_key and name are returned.
        Dim QStr As String = "select distinct rkv_key,name from fmsProject left join(" & vbCrLf
        QStr &= "Select distinct fmsProject.Id as idz from fmsProject left join ixxtab on fmsProject.Id=ixXTab.Id1" & vbCrLf
        QStr &= "where (ixxtab.xid=4 and id2 in (select id2 from ixxtab where id1=" & UID & " and xid=1))" & vbCrLf
        QStr &= ") as fmsAssign on fmsProject.Id=fmsAssign.idz " & vbCrLf
        QStr &= "where len(fmsproject.RKV_KEY)=6 and ISNUMERIC(rkv_key)<>0 and RKV_KEY<>'999999' and idz is not NULL"
        Return m_DataSource.RunQuery(QStr)
    End Function

    Public Shared Function GetAssignedOGroupProjectsForUser(UID As Integer) As DataTable
        'Zugewiesene Liegenschaften des Benutzers, die per OG zugewiesen werden
        Dim QStr As String = "select distinct rkv_key,name from fmsProject left join(" & vbCrLf
        QStr &= "Select distinct fmsProject.Id as idz from fmsProject left join ixxtab on fmsProject.Id=ixXTab.Id1" & vbCrLf
        ' Same filter as GetAssignedProjectsForUser, but only through the user's groups whose name
        ' starts with OG and whose LDAPGroup is not empty.
        QStr &= "where (ixxtab.xid=4 and id2 in (select id2 from ixxtab as ixtab left join ixGroup as gr on gr.Id=ixtab.id2 where id1=" & UID & " and xid=1 and gr.LDAPGroup<>'' AND gr.Name like 'OG%'))" & vbCrLf
        QStr &= ") as fmsAssign on fmsProject.Id=fmsAssign.idz " & vbCrLf
        QStr &= "where len(fmsproject.RKV_KEY)=6 and ISNUMERIC(rkv_key)<>0 and RKV_KEY<>'999999' and idz is not NULL"
        Return m_DataSource.RunQuery(QStr)
    End Function

    Public Shared Function GetOrgs() As DataTable
        Dim tTbl As New DataTable
        ' Any query error is ignored and the empty table is returned.
        Dim QStr As String = "select distinct rtrim(ltrim(Organisation)) as Organisation from ixuser where rtrim(ltrim(Organisation)) is not null and rtrim(ltrim(Organisation))<>'' order by Organisation"
        Try
            tTbl = m_DataSource.RunQuery(QStr)

        Catch ex As Exception
        End Try
        Return tTbl
    End Function

    Public Shared Function PNRExists(ByVal PNR As String, Optional ByVal ID As String = "") As Boolean
        Dim cnt As Integer
        ' Counts users with this PNR other than the one whose Id equals ID, so a user's own number
        ' is not a conflict. Quotes in both values are doubled.
        Dim Qstr As String = "select count(PNR) from ixuser where PNR='" & Replace(PNR, "'", "''") & "' and Id<>'" & Replace(ID, "'", "''") & "'"
        Try
            ' On error cnt stays 0 and the result is False.
            cnt = CInt(m_DataSource.GetValue(Qstr))
        Catch ex As Exception
        End Try
        Return cnt > 0
    End Function

    Public Shared Function GetGroupList(Bereich As String) As DataTable
        Dim tTbl As New DataTable
        Dim Qstr As String = ""
        ' 'Alle' lists every ix group with one of the five prefixes by trimmed name, with errors
        ' ignored. Any other value is passed to GetItemsForBerChanged.
        If Bereich = "Alle" Then
            Qstr = "select ID,rtrim(ltrim(SUBSTRING(Name,3,LEN(Name)-2))) as NAME from ixgroup where LEFT(Name,2) in ('LG','KG','OG','CG','SG') order by rtrim(ltrim(SUBSTRING(Name,3,LEN(Name)-2)))"
            Try
                tTbl = m_DataSource.RunQuery(Qstr)

            Catch ex As Exception
            End Try
        Else
            tTbl = GetItemsForBerChanged(Bereich, "Gruppen")
        End If
        Return tTbl
    End Function

    Public Shared Sub CopyUsers2Group(OriginalGroupID As Integer, NewGroupID As Integer)
        ' Copies the original group's user links to the new group, skipping users already in it.
        ' Each link is its own INSERT and there is no transaction.
        Dim QStr As String = "SELECT * FROM ixXTab WHERE XId=1 and Id2=" & OriginalGroupID & vbCrLf
        QStr &= "and Id1 not in (SELECT Id1 FROM ixXTab WHERE XId=1 and Id2=" & NewGroupID & ")"
        Dim tTbl = m_DataSource.RunQuery(QStr)
        If tTbl IsNot Nothing AndAlso tTbl.Rows.Count > 0 Then
            For Each Row As DataRow In tTbl.Rows
                QStr = "INSERT INTO ixXTab (XId,Id2,Id1) Values (1," & NewGroupID & "," & Row("Id1") & ")"
                m_DataSource.ExcecuteNonQuery(QStr)
            Next
        End If
    End Sub

    Public Shared Sub CopyRights2Group(OriginalGroupID As Integer, NewGroupID As Integer)
        ' Copies the original group's right links (group in Id1, XId 9), skipping rights the new
        ' group already holds.
        Dim QStr As String = "SELECT * FROM ixXTab WHERE XId=9 and Id1=" & OriginalGroupID & vbCrLf
        QStr &= "and Id2 not in (SELECT Id2 FROM ixXTab WHERE XId=9 and Id1=" & NewGroupID & ")"
        Dim tTbl = m_DataSource.RunQuery(QStr)
        If tTbl IsNot Nothing AndAlso tTbl.Rows.Count > 0 Then
            For Each Row As DataRow In tTbl.Rows
                QStr = "INSERT INTO ixXTab (XId,Id1,Id2) Values (9," & NewGroupID & "," & Row("Id2") & ")"
                m_DataSource.ExcecuteNonQuery(QStr)
            Next
        End If
    End Sub

    Public Shared Sub CopyProjects2Group(OriginalGroupID As Integer, NewGroupID As Integer)
        ' Copies every project link of the original group (group in Id2, XId 4) to the new group.
        Dim QStr As String = "SELECT * FROM ixXTab WHERE XId=4 and Id2=" & OriginalGroupID
        Dim tTbl = m_DataSource.RunQuery(QStr)
        If tTbl IsNot Nothing AndAlso tTbl.Rows.Count > 0 Then
            For Each Row As DataRow In tTbl.Rows
                QStr = "INSERT INTO ixXTab (XId,Id2,Id1) Values (4," & NewGroupID & "," & Row("Id1") & ")"
                m_DataSource.ExcecuteNonQuery(QStr)
            Next
        End If
    End Sub


    Public Shared Sub CopyUsers2Group(OriginalGroupID As Integer, NewGroupID As Integer, type As String)
        ' Only ix groups are copied. 'dox' and any other type do nothing.
        Select Case type.ToLower
            Case "dox"
            Case "ix"
                CopyUsers2Group(OriginalGroupID, NewGroupID)
        End Select
    End Sub

    Public Shared Sub CopyRights2Group(OriginalGroupID As Integer, NewGroupID As Integer, type As String)
        ' Same type dispatch as the user copy.
        Select Case type.ToLower
            Case "dox"
            Case "ix"
                CopyRights2Group(OriginalGroupID, NewGroupID)
        End Select
    End Sub

    Public Shared Sub CopyProjects2Group(OriginalGroupID As Integer, NewGroupID As Integer, type As String)
        ' Same type dispatch as the user copy.
        Select Case type.ToLower
            Case "dox"
            Case "ix"
                CopyProjects2Group(OriginalGroupID, NewGroupID)
        End Select
    End Sub

    Public Shared Sub CopyGroups2Right(OriginalRightID As Integer, NewRightID As Integer)
        ' Gives the new right every group that holds the original right, one INSERT per group.
        Dim QStr As String = "SELECT * FROM ixXTab WHERE XId=9 and Id2=" & OriginalRightID
        Dim tTbl = m_DataSource.RunQuery(QStr)
        If tTbl IsNot Nothing AndAlso tTbl.Rows.Count > 0 Then
            For Each Row As DataRow In tTbl.Rows
                QStr = "INSERT INTO ixXTab (XId,Id1,Id2) Values (9," & Row("Id1") & "," & NewRightID & ")"
                m_DataSource.ExcecuteNonQuery(QStr)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Users with status 10 whose groups hold a project whose RKV_KEY starts with rkvId. LEFT
    ''' compares the first Len(rkvId) characters, so '12' matches '123456'. Only users present in
    ''' userCache.ADUsersById are returned, as the cached objects.
    ''' </summary>
    Public Shared Function GetUsersForProject(ByVal rkvId As String, ByVal userCache As ADUserDictionary) As ADUserDictionary
        Dim Qstr As String
        Qstr = "SELECT distinct us.* from ixUser as us" & vbCrLf
        Qstr &= "inner join ixXTab as usXgr on usXgr.Id1=us.Id and usXgr.XId=1" & vbCrLf
        Qstr &= "inner join ixXTab as grXpr on grXpr.Id2=usXgr.Id2 and grXpr.XId=4" & vbCrLf
        Qstr &= "inner join fmsProject as pr on pr.Id=grXpr.Id1" & vbCrLf
        Qstr &= "where LEFT(pr.RKV_KEY," & Len(rkvId) & ")='" & rkvId & "'" & vbCrLf
        Qstr &= "and us.status=10" & vbCrLf
        Qstr &= "order by us.Name"
        'Hier die Daten aller Benutzer holen. In Anmeldung dann nurUserIDDataTable abfüllen....
        Dim tTbl As DataTable = m_DataSource.RunQuery(Qstr)

        Dim users As New ADUserDictionary
        If tTbl.Rows.Count > 0 Then

            For Each Row As DataRow In tTbl.Rows

                If userCache.ADUsersById.ContainsKey(CInt(Row("ID"))) Then
                    users.Add(userCache.ADUsersById(CInt(Row("ID"))))
                End If
            Next
        End If

        Return users
    End Function

    Public Shared Function GetGroupsWithOGroup() As DataTable
        ' ix groups with a non-empty LDAPGroup whose name starts with OG, KG or CG.
        Dim QStr As String = "SELECT * FROM ixGroup WHERE LDAPGroup<>'' AND (Name like 'OG%' or Name like 'KG%' or Name like 'CG%')"
        Dim tTbl = m_DataSource.RunQuery(QStr)
        Return tTbl
    End Function

    Public Shared Function GetUserID(ByVal Loginname As String) As Integer
        ' Matches the exact login or any login ending in a backslash plus the name, so 'abc' finds
        ' both 'abc' and 'DOM\abc'. Quotes in the name are doubled.
        Dim QStr As String = "SELECT Id FROM ixUser WHERE [User] = '" & Replace(Loginname, "'", "''") & "' OR [User] like '%\" & Replace(Loginname, "'", "''") & "'"
        Return m_DataSource.GetValue(QStr)
    End Function

    Public Shared Function GetUserName(ByVal Loginname As String) As String
        ' Same login match as GetUserID, returning the Name column.
        Dim QStr As String = "SELECT Name FROM ixUser WHERE [User] = '" & Replace(Loginname, "'", "''") & "' OR [User] like '%\" & Replace(Loginname, "'", "''") & "'"
        Return m_DataSource.GetValue(QStr)
    End Function

    Public Shared Function GetOIDCUserName(ByVal Loginname As String) As String
        ' Same login match as GetUserID, returning OIDC_LoginName.
        Dim QStr As String = "SELECT OIDC_LoginName FROM ixUser WHERE [User] = '" & Replace(Loginname, "'", "''") & "' OR [User] like '%\" & Replace(Loginname, "'", "''") & "'"
        Return m_DataSource.GetValue(QStr)
    End Function

    'Caching in getuser

    Private Shared m_CachedUserProjectsFromOGroup As Dictionary(Of Integer, List(Of String))

    ''' <summary>
    ''' Drops the cache, so the next HasUserProjectFromOGroup call reloads it from the database.
    ''' </summary>
    Public Shared Sub ClearCachedUserProjectsFromOGroup()
        m_CachedUserProjectsFromOGroup = Nothing
    End Sub

    ''' <summary>
    ''' On first use, loads for all users at once the six-character RKV keys of projects reached
    ''' through OG groups with an LDAPGroup, keyed by user id. Later calls answer from memory until
    ''' the cache is cleared. A user without entries gets Nothing, which this Boolean function
    ''' returns as False.
    ''' </summary>
    Public Shared Function HasUserProjectFromOGroup(UID As Integer, RKV_ID As String) As Boolean
        If m_CachedUserProjectsFromOGroup Is Nothing Then
            Dim tQStr As String
            tQStr = "select distinct us.Id,fmsProject.RKV_KEY from fmsProject" & vbCrLf
            tQStr &= "left join ixXTab as pr2gr on pr2gr.Id1=fmsProject.Id" & vbCrLf
            tQStr &= "left join ixXTab as gr2us on gr2us.Id2=pr2gr.Id2" & vbCrLf
            tQStr &= "left join ixGroup as gr on gr.Id=gr2us.Id2" & vbCrLf
            tQStr &= "left join ixUser as us on us.Id=gr2us.id1" & vbCrLf
            tQStr &= "where pr2gr.XId=4 and gr2us.XId=1 and us.Id is not NULL and gr.LDAPGroup<>'' and gr.Name like 'OG%' and LEN(fmsproject.RKV_KEY)=6"
            Dim tTbl As DataTable = m_DataSource.RunQuery(tQStr)

            m_CachedUserProjectsFromOGroup = New Dictionary(Of Integer, List(Of String))

            If tTbl.Rows.Count > 0 Then
                For Each r As DataRow In tTbl.Rows
                    ' The first key for a user creates its list. DISTINCT in the query keeps each
                    ' user and key pair once.
                    If Not m_CachedUserProjectsFromOGroup.ContainsKey(r("Id")) Then m_CachedUserProjectsFromOGroup.Add(r("Id"), New List(Of String))
                    m_CachedUserProjectsFromOGroup(r("Id")).Add(CStr(r("RKV_KEY")))
                Next
            End If
        End If

        If m_CachedUserProjectsFromOGroup.ContainsKey(UID) Then
            Return m_CachedUserProjectsFromOGroup(UID).Contains(RKV_ID)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Per-user RKV keys from groups with ForceLDAPAssign set. HasForcedLDAPAssign fills it on
    ''' first use and ClearCachedUserProjectsForcedLDAPAssign empties it.
    ''' </summary>
    Private Shared m_CachedUserProjectsForcedLDAPAssign As Dictionary(Of Integer, List(Of String))

    Public Shared Sub ClearCachedUserProjectsForcedLDAPAssign()
        m_CachedUserProjectsForcedLDAPAssign = Nothing
    End Sub

    ''' <summary>
    ''' Same caching as HasUserProjectFromOGroup, but any group with ForceLDAPAssign not 0 counts,
    ''' whatever its name prefix or LDAPGroup.
    ''' </summary>
    Public Shared Function HasForcedLDAPAssign(UID As Integer, RKV_ID As String) As Boolean
        If m_CachedUserProjectsForcedLDAPAssign Is Nothing Then
            Dim tQStr As String
            tQStr = "select distinct us.Id,fmsProject.RKV_KEY from fmsProject" & vbCrLf
            tQStr &= "left join ixXTab as pr2gr on pr2gr.Id1=fmsProject.Id" & vbCrLf
            tQStr &= "left join ixXTab as gr2us on gr2us.Id2=pr2gr.Id2" & vbCrLf
            tQStr &= "left join ixGroup as gr on gr.Id=gr2us.Id2" & vbCrLf
            tQStr &= "left join ixUser as us on us.Id=gr2us.id1" & vbCrLf
            tQStr &= "where pr2gr.XId=4 and gr2us.XId=1 and us.Id is not NULL and gr.ForceLDAPAssign<>0 and LEN(fmsproject.RKV_KEY)=6"

            Dim tTbl As DataTable = m_DataSource.RunQuery(tQStr)

            m_CachedUserProjectsForcedLDAPAssign = New Dictionary(Of Integer, List(Of String))

            If tTbl.Rows.Count > 0 Then
                For Each r As DataRow In tTbl.Rows
                    If Not m_CachedUserProjectsForcedLDAPAssign.ContainsKey(r("Id")) Then m_CachedUserProjectsForcedLDAPAssign.Add(r("Id"), New List(Of String))
                    m_CachedUserProjectsForcedLDAPAssign(r("Id")).Add(CStr(r("RKV_KEY")))
                Next
            End If
        End If

        If m_CachedUserProjectsForcedLDAPAssign.ContainsKey(UID) Then
            Return m_CachedUserProjectsForcedLDAPAssign(UID).Contains(RKV_ID)
        End If
        Return Nothing
    End Function

    Public Shared Function GetUsersOGroups(UID As Integer) As DataTable
        ' The user's OG groups that have a non-empty LDAPGroup, with all group columns.
        Dim QStr As String = "SELECT gr.* from ixXTab as Xtab" & vbCrLf
        QStr &= "LEFT JOIN ixGroup as gr on gr.Id=Xtab.Id2" & vbCrLf
        QStr &= "WHERE Xtab.Id1=" & UID & " AND gr.LDAPGroup<>'' AND gr.Name like 'OG%' AND Xtab.XId=1" & vbCrLf
        Dim tTbl = m_DataSource.RunQuery(QStr)
        Return tTbl
    End Function

    Public Shared Function SelectFehlendeLiegenschaften() As DataTable
        ' ClassId 2 projects whose RKV_KEY appears in the Remark of no LG or CG group.
        ' InsertLGGroup writes the key into the Remark, so a project drops off this list once its
        ' group exists.
        Dim QStr As String = "select * from fmsproject where RKV_KEY not in (select RKV_KEY from fmsProject as proj" & vbCrLf
        QStr &= "inner join ixGroup as gr on gr.Remark like '%' + proj.RKV_KEY + '%'" & vbCrLf
        QStr &= "where proj.ClassId=2 and (gr.Name like 'LG%' or gr.Name like 'CG%')) and ClassId=2" & vbCrLf
        Dim tTbl = m_DataSource.RunQuery(QStr)
        Return tTbl
    End Function

    Public Shared Sub InsertLGGroup(Name As String, RKV_KEY As String)
        ' Example: name 'Nord' and key '123456' give group 'LG Nord' with Remark
        ' 'Liegenschaftsgruppe Nord (123456)'.
        Dim QStr As String = "INSERT INTO ixGroup (Name,Remark,ForceLDAPAssign) VALUES ('LG ' + @name, 'Liegenschaftsgruppe ' + @name + ' (' + @key + ')',0)"
        Dim Params As New List(Of DbParameter)
        Params.Add(m_DataSource.GetNewParameter("@name", Name))
        Params.Add(m_DataSource.GetNewParameter("@key", RKV_KEY))
        m_DataSource.ExcecuteNonQuery(QStr, Params.ToArray)

        ' The new group's id is taken as MAX(Id), which assumes no other group was inserted in
        ' between.
        Dim GroupID As String = m_DataSource.GetValue("SELECT MAX(Id) FROM ixGroup").ToString

        Dim DtProjects = m_DataSource.RunQuery("SELECT * FROM fmsProject WHERE RKV_KEY like @key + '%'", New DbParameter() {m_DataSource.GetNewParameter("@key", RKV_KEY)})
        ' Each project whose RKV_KEY starts with the key is linked by XId 4, with the project in
        ' Id1 and the group in Id2.
        For Each Row As DataRow In DtProjects.Rows
            AddOrDelZuweisung("A", Row("Id"), GroupID, CStr(4))
        Next

        'Alle Parentzuweisungen
        AssignParentProjectNode(CInt(m_DataSource.GetValue("SELECT Id FROM fmsProject WHERE RKV_KEY = '" & RKV_KEY & "'").ToString), CInt(GroupID))
    End Sub

    ''' <summary>
    ''' Walks up ParentId and links each ancestor to the group until ParentId is 0 or less. Example:
    ''' project 30 has parent 20, whose parent 10 has ParentId 0, so 20 and 10 are linked.
    ''' </summary>
    Private Shared Sub AssignParentProjectNode(ID As Integer, GroupID As Integer)
        Dim ParentID As Object = m_DataSource.GetValue("SELECT ParentId FROM fmsProject WHERE Id=" & ID)
        If ParentID > 0 Then
            AddOrDelZuweisung("A", ParentID, GroupID, CStr(4))
            AssignParentProjectNode(ParentID, GroupID)
        End If
    End Sub

    Public Shared Function SelectDoxAppSpaces() As DataTable
        Dim QStr As String = "SELECT * FROM ISH_DOX.APPSPACES"
        Dim tTbl As DataTable = m_DataSource.RunQuery(QStr)
        Return tTbl
    End Function

    ''' <summary>
    ''' Returns the first sys.triggers row with this name, or Nothing when none exists.
    ''' </summary>
    Public Shared Function GetTrigger(name As String) As DataRow
        Dim res As DataRow = Nothing

        Dim parameters As New List(Of DbParameter)

        Dim QStr As String = "SELECT name FROM [sys].[triggers] where name = @name"
        parameters.Add(m_DataSource.GetNewParameter("@name", name))

        Dim Dt = m_DataSource.RunQuery(QStr, parameters.ToArray)
        If Dt IsNot Nothing AndAlso Dt.Rows.Count > 0 Then res = Dt.Rows(0)

        Return res
    End Function

    ''' <summary>
    ''' Checked is 1 when every table of the area has HASTRIGGER set, 0 when none has, and -1 when
    ''' mixed. Example: three tables, two with triggers, give sum 2 and count 3, so -1. An area
    ''' without tables has one joined NULL row where both comparisons fail, so it also gets -1.
    ''' </summary>
    Public Shared Function SelectHistoryBereich() As DataTable
        Dim Dt As DataTable = Nothing
        Try
            Dim QStr As String = "select min(hb.ID) as ID,min(hb.Name) as Name," & vbCrLf
            QStr &= "case when sum(convert(int,ht.HASTRIGGER)) = count(*) then 1 else case when sum(convert(int,ht.HASTRIGGER)) = 0 then 0 else -1 end end as Checked" & vbCrLf
            QStr &= "from T_FM_History_Bereich as hb" & vbCrLf
            QStr &= "left join T_FM_History_Table as ht on hb.ID = ht.BEREICHID" & vbCrLf
            QStr &= "group by hb.ID" & vbCrLf
            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' tableName is used as a LIKE pattern, so % and _ in it act as wildcards. Errors return
    ''' Nothing after a message.
    ''' </summary>
    Public Shared Function SelectTablesLikeTableName(tableName As String) As DataTable
        Dim Dt As DataTable = Nothing

        Try

            Dim QStr As String = "select t.name as TableName,s.name as [Schema], (s.name + '.' + t.name) as FullName" & vbCrLf
            QStr &= "from sys.tables as t" & vbCrLf
            QStr &= "left join sys.schemas as s on t.schema_id = s.schema_id" & vbCrLf
            QStr &= "where t.name like '" & tableName & "' " & vbCrLf
            QStr &= "order by s.name, t.name"

            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

        Return Dt


    End Function

    ''' <summary>
    ''' HasTrigger is 1 when a trigger named schema_table_ChangeTracking exists. The names are
    ''' pasted into an IN list. An empty list leaves 'in ( )', which SQL Server rejects, so the
    ''' catch shows the error and Nothing is returned.
    ''' </summary>
    Public Shared Function SelectTables(tableNames As List(Of String)) As DataTable
        Dim Dt As DataTable = Nothing

        Try

            Dim QStr As String = "select t.name as TableName,s.name as [Schema], (s.name + '.' + t.name) as FullName, (case when tr.object_id is null then 0 else 1 end) as HasTrigger" & vbCrLf
            QStr &= "from sys.tables as t" & vbCrLf
            QStr &= "left join sys.schemas as s on t.schema_id = s.schema_id" & vbCrLf
            QStr &= "left join [sys].[triggers] as tr on tr.name = s.name +'_'+ t.name + '_ChangeTracking' " & vbCrLf
            QStr &= "where t.name in ( " & vbCrLf
            For Each o In tableNames
                QStr &= "'" & o & "',"
            Next
            QStr = QStr.TrimEnd(",") & ")" & vbCrLf
            QStr &= "order by s.name, t.name"

            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

        Return Dt


    End Function

    ''' <summary>
    ''' ChangeTracking_Type is 1 for a schema_table_ChangeTracking trigger, 2 for
    ''' schema_table_ChangeTrackingDeferred and 0 for none, and 1 wins when both exist. FullName
    ''' uses dbo when SCHEMA is NULL.
    ''' </summary>
    Public Shared Function SelectHistoryTables(bereich As Integer) As DataTable
        Dim Dt As DataTable = Nothing
        Try
            Dim QStr As String = "select ID,BEREICHID,[Schema],Tablename, (isnull([SCHEMA],'dbo') + '.' + TABLENAME) as FullName , (case when ISNULL(tr.object_id,0) <> 0 then 1 else case when ISNULL(trd.object_id,0) <> 0 then 2 else 0 end end) as ChangeTracking_Type" & vbCrLf
            QStr &= "From T_FM_History_Table As ht " & vbCrLf
            QStr &= "left Join [sys].[triggers] as tr on tr.name = ht.[SCHEMA] +'_'+ ht.TABLENAME + '_ChangeTracking' " & vbCrLf
            QStr &= "left join [sys].[triggers] as trd on trd.name = ht.[SCHEMA] +'_'+ ht.TABLENAME + '_ChangeTrackingDeferred' " & vbCrLf
            QStr &= "where BEREICHID = " & bereich & " order by FullName"
            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' True unless the query returns a table with no rows, so a Nothing table also counts as used.
    ''' Only registrations with HASTRIGGER 1 are counted.
    ''' </summary>
    Public Shared Function IsHistoryTableUsed(name As String, schema As String) As Boolean

        Dim res As Boolean = True
        Dim Dt As DataTable = Nothing
        Dim QStr As String = "select * from T_FM_History_Table where HASTRIGGER = 1 and Tablename = '" & name & "' and [SCHEMA] = '" & schema & "'"
        Dt = m_DataSource.RunQuery(QStr)

        If Dt IsNot Nothing AndAlso Dt.Rows.Count = 0 Then
            res = False
        End If

        Return res

    End Function

    Public Shared Function SelectAllTables() As DataTable
        Dim Dt As DataTable = Nothing
        Try
            ' Same 0/1/2 trigger type as SelectHistoryTables, for every table in the database.
            Dim QStr As String = "select t.name as TableName,s.name as [Schema], (s.name + '.' + t.name) as FullName, (case when ISNULL(tr.object_id,0) <> 0 then 1 else case when ISNULL(trd.object_id,0) <> 0 then 2 else 0 end end) as ChangeTracking_Type" & vbCrLf
            QStr &= "from sys.tables as t" & vbCrLf
            QStr &= "left join sys.schemas as s on t.schema_id = s.schema_id" & vbCrLf
            QStr &= "left join [sys].[triggers] as tr on tr.name = s.name +'_'+ t.name + '_ChangeTracking' " & vbCrLf
            QStr &= "left join [sys].[triggers] as trd on trd.name = s.name +'_'+ t.name + '_ChangeTrackingDeferred' " & vbCrLf
            QStr &= "order by s.name, t.name"
            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' Tables with no T_FM_History_Table row for their schema and name. There is no Try, so errors
    ''' reach the caller.
    ''' </summary>
    Public Shared Function SelectUnassignedTables() As DataTable
        Dim QStr As String = ""

        QStr &= "select t.name as TableName,s.name as [Schema], (s.name + '.' + t.name) as FullName, (case when ISNULL(tr.object_id,0) <> 0 then 1 else case when ISNULL(trd.object_id,0) <> 0 then 2 else 0 end end) as ChangeTracking_Type" & vbCrLf
        QStr &= "from sys.tables as t" & vbCrLf
        QStr &= "left Join sys.schemas as s on t.schema_id = s.schema_id" & vbCrLf
        QStr &= "left Join T_FM_History_Table As ta On t.name = ta.TABLENAME And s.name = ta.[SCHEMA]" & vbCrLf
        QStr &= "left Join [sys].[triggers] as tr on tr.name = s.name +'_'+ t.name + '_ChangeTracking' " & vbCrLf
        QStr &= "left join [sys].[triggers] as trd on trd.name = s.name +'_'+ t.name + '_ChangeTrackingDeferred' " & vbCrLf
        QStr &= "where ta.ID is NULL" & vbCrLf
        QStr &= "order by s.name,t.name" & vbCrLf

        Return m_DataSource.RunQuery(QStr)
    End Function

    Public Shared Function SelectAllBereiche() As DataTable
        Dim Dt As DataTable = Nothing
        Try
            ' All history areas by name. Errors return Nothing after a message.
            Dim QStr As String = "select * from [T_FM_History_Bereich]" & vbCrLf
            QStr &= "order by name"
            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

        Return Dt
    End Function

    ''' <summary>
    ''' True when an area with exactly this name exists. On error the result is also True, after a
    ''' message.
    ''' </summary>
    Public Shared Function IsHistoryBerichNameUses(name As String) As Boolean

        Dim res As Boolean = False
        Dim Dt As DataTable = Nothing
        Try
            Dim QStr As String = "select ID from T_FM_History_Bereich where Name = '" & Replace(name, "'", "''") & "'"
            Dt = m_DataSource.RunQuery(QStr)
            If Dt.Rows.Count > 0 Then res = True
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.OkOnly)
            res = True
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Newest rows first by AuditID, at most top of them. tables is pasted into IN unchanged, so it
    ''' must already be a quoted, comma-separated list such as 'A','B'.
    ''' </summary>
    Public Shared Function SelectTopHistory(Optional top As Integer = 5000, Optional tables As String = "") As DataTable
        Dim Dt As DataTable = Nothing
        Try
            Dim QStr As String = "select top " & top & " * from T_FM_CHANGETRACKING" & vbCrLf
            If tables <> "" Then
                QStr &= "where TableName in (" & tables & ")" & vbCrLf
            End If
            QStr &= "order by AuditID desc"
            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)

        End Try

        Return Dt
    End Function

    Public Shared Function SelectDistinctHistoryBereich() As DataTable
        Dim Dt As DataTable = Nothing
        Try
            ' Distinct Bereich values of T_FM_HISTORY, sorted.
            Dim QStr As String = "select distinct Bereich from T_FM_HISTORY order by Bereich"
            Dt = m_DataSource.RunQuery(QStr)
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
        End Try

        Return Dt
    End Function

    Public Shared Function CreateTrigger(tableName As String) As Boolean

        Dim parameters As New List(Of DbParameter)

        ' The script comes from My.Settings.CreateTrigger. GO is a batch separator of client tools
        ' that the server does not accept, so every case-sensitive occurrence of 'GO' is replaced
        ' by ';'.
        Dim QStr As String = My.Settings.CreateTrigger.Replace("GO", ";")
        parameters.Add(m_DataSource.GetNewParameter("@TriggerTable", tableName))
        m_DataSource.RunQuery(QStr, parameters.ToArray)

        ' Returns True whenever no exception is thrown. Failures surface as exceptions.
        Return True

    End Function

    Public Shared Sub CreateDeferredTrigger(schema As String, table As String)


        Dim QStr As String = ""
        ' Creates schema_table_ChangeTrackingDeferred on [schema].[table], the name that
        ' SelectHistoryTables and SelectAllTables look for. After each insert, update or delete it
        ' stores its table and schema, the client host name, the changed rows as XML and the
        ' COLUMNS_UPDATED mask in T_FM_CHANGETRACKING_deferred.
        QStr &= $"CREATE TRIGGER [{schema}].[{schema}_{table}_ChangeTrackingDeferred] " & vbCrLf
        QStr &= $"   ON  [{schema}].[{table}]" & vbCrLf
        QStr &= "   AFTER INSERT,DELETE,UPDATE" & vbCrLf
        QStr &= "AS " & vbCrLf
        QStr &= "BEGIN" & vbCrLf
        QStr &= "       -- SET NOCOUNT ON added to prevent extra result sets from" & vbCrLf
        QStr &= "       -- interfering with SELECT statements." & vbCrLf
        QStr &= "       SET NOCOUNT ON;" & vbCrLf
        QStr &= vbCrLf
        QStr &= "    " & vbCrLf
        QStr &= "       declare @TableName nvarchar(300)," & vbCrLf
        QStr &= "             @UserName nvarchar(300)," & vbCrLf
        QStr &= "             @DataInserted xml," & vbCrLf
        QStr &= "             @DataDeleted xml," & vbCrLf
        QStr &= vbTab & vbTab & vbTab & " @TableSchema nvarchar(300)" & vbCrLf
        QStr &= vbCrLf
        QStr &= "       select @UserName = HOST_NAME() " & vbCrLf
        QStr &= vbCrLf
        QStr &= vbCrLf
        ' The trigger finds its own table through @@PROCID, so the body does not depend on the
        ' table name.
        QStr &= "       select @TableName = OBJECT_NAME(parent_object_id), @TableSchema = SCHEMA_NAME([schema_id])" & vbCrLf
        QStr &= "             FROM sys.objects " & vbCrLf
        QStr &= "             WHERE sys.objects.name = OBJECT_NAME(@@PROCID)" & vbCrLf
        QStr &= vbCrLf
        ' BINARY BASE64 lets binary column values be written into the XML.
        QStr &= "       select @DataInserted = (select * from [inserted] for xml auto, elements, BINARY BASE64)" & vbCrLf
        QStr &= "       select @DataDeleted = (select * from [deleted] for xml auto, elements, BINARY BASE64)" & vbCrLf
        QStr &= "             " & vbCrLf
        QStr &= vbCrLf
        QStr &= "       insert into T_FM_CHANGETRACKING_deferred ([TableSchema],[TableName],[UpdateDate],[UserName],[DataInserted],[DataDeleted],[ColumnsUpdated])" & vbCrLf
        QStr &= "       VALUES (@TableSchema,@TableName,GETDATE(),@UserName,@DataInserted,@DataDeleted,COLUMNS_UPDATED())" & vbCrLf
        QStr &= vbCrLf
        QStr &= vbCrLf
        QStr &= "END" & vbCrLf

        m_DataSource.ExcecuteNonQuery(QStr)
    End Sub

    Public Shared Function InsertHistoryBereich(name As String) As Integer
        ' The new id is read back as MAX(ID) after the insert.
        Dim QStr As String = "insert into T_FM_History_Bereich (Name) values ('" & Replace(name, "'", "''") & "')"
        m_DataSource.ExcecuteNonQuery(QStr)
        Dim newID As Integer = CInt(m_DataSource.GetValue("SELECT MAX(ID) FROM T_FM_History_Bereich"))
        Return newID
    End Function

    Public Shared Function InsertHistoryTable(bereichId As Integer, tableName As String, schema As String) As Integer
        ' Registers a table with HASTRIGGER 0 and returns MAX(ID) as its id.
        Dim QStr As String = "insert into T_FM_History_Table (BEREICHID,TABLENAME,HASTRIGGER,[SCHEMA]) values (" & bereichId & ",'" & tableName & "',0,'" & schema & "')"
        m_DataSource.ExcecuteNonQuery(QStr)
        Dim newID As Integer = CInt(m_DataSource.GetValue("SELECT MAX(ID) FROM T_FM_History_Table"))
        Return newID
    End Function

    Public Shared Sub UpdateHistoryBereich(id As Integer, triggerType As Integer)
        ' Stores the chosen trigger type for the area.
        Dim QStr As String = String.Format("UPDATE T_FM_History_Bereich set ChangeTracking_Type = {0} WHERE ID = {1}", triggerType, id)
        m_DataSource.ExcecuteNonQuery(QStr)
    End Sub

    Public Shared Function UpdateHistoryTables(id As Integer, hasTrigger As Boolean) As Boolean

        Dim res As Boolean = False
        Dim Dt As DataTable = Nothing
        Try
            ' CInt(True) is -1 in Visual Basic, so True writes -1 and False writes 0 into
            ' HASTRIGGER. The result is False only after a caught error.
            Dim QStr As String = "update T_FM_History_Table SET HASTRIGGER = " & CInt(hasTrigger) & " where ID = " & id
            m_DataSource.RunQuery(QStr)
            res = True
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
            res = False
        End Try

        Return res
    End Function

    Public Shared Function UpdateHistoryTables(tablename As String, schema As String, hasTrigger As Boolean) As Boolean

        Dim res As Boolean = False
        Dim Dt As DataTable = Nothing
        Try
            ' Same update by table name and schema instead of id. CInt(True) again gives -1.
            Dim QStr As String = "update T_FM_History_Table SET HASTRIGGER = " & CInt(hasTrigger) & " where TABLENAME = '" & tablename & "' and [SCHEMA] = '" & schema & "'"
            m_DataSource.RunQuery(QStr)
            res = True
        Catch ex As Exception
            MsgBox(ex.ToString, MsgBoxStyle.Exclamation)
            res = False
        End Try

        Return res
    End Function


    Public Shared Sub DropTrigger(tableName As String, schemaName As String, triggerExt As String)
        ' The trigger name is the schema, an underscore, the table and triggerExt, so 'dbo',
        ' 'Orders' and '_ChangeTracking' give dbo_Orders_ChangeTracking. IF EXISTS turns a missing
        ' trigger into a no-op.
        Dim trigger = $"{schemaName}_{tableName}{triggerExt}"
        Dim QStr As String = "IF EXISTS (SELECT * FROM sys.triggers" & vbCrLf
        QStr &= $"WHERE name = '{trigger}')" & vbCrLf
        QStr &= $"DROP TRIGGER {schemaName}.{trigger}"
        m_DataSource.ExcecuteNonQuery(QStr)
    End Sub

    Public Shared Function DeleteTrigger(tablename As String, schema As String) As Boolean

        Dim parameters As New List(Of DbParameter)

        ' The name is schema_table with no suffix. The existence check uses a parameter, while
        ' DROP needs the name in the text. The method always returns True.
        Dim triggerName = schema & "_" & tablename

        Dim QStr As String = "IF EXISTS (SELECT * FROM sys.triggers" & vbCrLf
        QStr &= "WHERE name = @TriggerName)" & vbCrLf
        QStr &= "DROP TRIGGER " & schema & "." & triggerName

        parameters.Add(m_DataSource.GetNewParameter("@TriggerName", triggerName))
        m_DataSource.RunQuery(QStr, parameters.ToArray)
        Return True
    End Function

    Public Shared Sub DeleteHistoryTable(id As Integer)
        ' Removes one table registration. Any trigger on that table is not touched here.
        Dim QStr As String = "delete from T_FM_History_Table where ID = " & id
        m_DataSource.RunQuery(QStr)
    End Sub

    Public Shared Sub DeleteHistoryBereich(id As Integer)
        ' The area's table rows go first, then the area itself.
        Dim QStr As String = "delete from T_FM_History_Table where BEREICHID = " & id
        m_DataSource.RunQuery(QStr)
        QStr = "delete from T_FM_History_Bereich where ID = " & id
        m_DataSource.RunQuery(QStr)
    End Sub

    Public Shared Sub InsertBereichAssign(groupID As String, bereichID As String)
        ' TypeName 'Bereich' is the assign kind that Be2Us, Be2ATVBe and Grp2ATVBe read.
        Dim QStr As String = "Insert into ATV_Bereich_Assign (TypeName,GroupId,BereichId) Values (" & vbCrLf
        QStr &= "'Bereich','" & groupID & "','" & bereichID & "')" & vbCrLf

        m_DataSource.RunQuery(QStr)

    End Sub

    Public Shared Sub UpdateBereichAssign(groupID As String, bereichID As String, id As Integer)
        ' Overwrites group and area of assign row id and sets its kind to Bereich.
        Dim QStr As String = "update ATV_Bereich_Assign set  TypeName = 'Bereich', GroupId = '" & groupID & "', BereichId = '" & bereichID & "'" & vbCrLf
        QStr &= "where ID = " & id

        m_DataSource.RunQuery(QStr)

    End Sub

    Public Shared Function SelectBereichAssign(id As Integer) As DataTable
        Dim Dt As DataTable = Nothing
        Dim QStr As String = "Select * from ATV_Bereich_Assign" & vbCrLf
        QStr &= "where ID = " & id

        Dt = m_DataSource.RunQuery(QStr)

        Return Dt
    End Function

    Public Shared Function DeleteDoubleSec_Assign() As Integer
        ' Keeps the row with the lowest Id of each (xid, id1, id2) group and deletes the rest,
        ' returning ExecuteNonQuery's affected row count. Example: Ids 4, 9 and 12 with equal
        ' triples keep 4 and return 2. The command is created on m_DataSource.Connection directly.
        Dim Qstr As String = "WITH Dublicates_CTE(xid, id1, id2, Id)" & vbCrLf
        Qstr &= "AS(" & vbCrLf
        Qstr &= "SELECT xid, id1,id2, Min(Id) Id FROM ISH_DOX.SEC_ASSIGN" & vbCrLf
        Qstr &= "GROUP BY xid, id1,id2" & vbCrLf
        Qstr &= "HAVING Count(*) > 1)" & vbCrLf
        Qstr &= "DELETE FROM ISH_DOX.SEC_ASSIGN" & vbCrLf
        Qstr &= "WHERE Id IN (" & vbCrLf
        Qstr &= "SELECT SEC_ASSIGN.Id FROM ISH_DOX.SEC_ASSIGN" & vbCrLf
        Qstr &= "INNER JOIN Dublicates_CTE" & vbCrLf
        Qstr &= "ON SEC_ASSIGN.xid = Dublicates_CTE.xid" & vbCrLf
        Qstr &= "AND SEC_ASSIGN.id1 = Dublicates_CTE.id1" & vbCrLf
        Qstr &= "AND SEC_ASSIGN.id2 = Dublicates_CTE.id2" & vbCrLf
        Qstr &= "AND SEC_ASSIGN.Id <> Dublicates_CTE.Id)" & vbCrLf

        Dim cmd As DbCommand = m_DataSource.Connection.CreateCommand
        cmd.CommandText = Qstr
        Return cmd.ExecuteNonQuery

    End Function

    Public Shared Function DeleteDoublATV_Bereich_Assign() As Integer

        ' Same for ATV_Bereich_Assign over five columns. GroupId is compared NULL-safe, but a NULL
        ' in TypeName, AssignedKeyType, AssignedKey or BereichId makes the join fail, so such rows
        ' are never deleted.
        Dim Qstr As String = "WITH Dublicates_ATV(ID, TypeName, AssignedKeyType, AssignedKey, BereichId, GroupId)" & vbCrLf
        Qstr &= "AS(" & vbCrLf
        Qstr &= "SELECT min(ID) ID, TypeName, AssignedKeyType, AssignedKey, BereichId, GroupId FROM ATV_Bereich_Assign" & vbCrLf
        Qstr &= "GROUP BY TypeName, AssignedKeyType, AssignedKey, BereichId, GroupId" & vbCrLf
        Qstr &= "HAVING Count(*) > 1)" & vbCrLf
        Qstr &= "DELETE FROM ATV_Bereich_Assign" & vbCrLf
        Qstr &= "WHERE Id IN (" & vbCrLf
        Qstr &= "SELECT ATV_Bereich_Assign.Id FROM ATV_Bereich_Assign" & vbCrLf
        Qstr &= "INNER JOIN Dublicates_ATV" & vbCrLf
        Qstr &= "ON ATV_Bereich_Assign.TypeName = Dublicates_ATV.TypeName" & vbCrLf
        Qstr &= "AND ATV_Bereich_Assign.AssignedKeyType = Dublicates_ATV.AssignedKeyType" & vbCrLf
        Qstr &= "AND ATV_Bereich_Assign.AssignedKey = Dublicates_ATV.AssignedKey" & vbCrLf
        Qstr &= "AND ATV_Bereich_Assign.BereichId = Dublicates_ATV.BereichId" & vbCrLf
        Qstr &= "AND (ATV_Bereich_Assign.GroupId = Dublicates_ATV.GroupId OR (ATV_Bereich_Assign.GroupId IS NULL AND Dublicates_ATV.GroupId IS NULL))" & vbCrLf
        Qstr &= "AND ATV_Bereich_Assign.Id <> Dublicates_ATV.Id)" & vbCrLf

        Dim cmd As DbCommand = m_DataSource.Connection.CreateCommand
        cmd.CommandText = Qstr

        Return cmd.ExecuteNonQuery

    End Function

    Public Shared Function DeleteDoubleIxXTab() As Integer
        ' Same for ixxtab, keeping the lowest AUTO_ID of each (xid, id1, id2) group.
        Dim Qstr As String = "WITH Dublicates_IX(xid, id1, id2, AUTO_ID)" & vbCrLf
        Qstr &= "AS(" & vbCrLf
        Qstr &= "SELECT xid, id1,id2, Min(AUTO_ID) AUTO_ID FROM ixxtab" & vbCrLf
        Qstr &= "GROUP BY xid, id1,id2" & vbCrLf
        Qstr &= "HAVING Count(*) > 1)" & vbCrLf
        Qstr &= "DELETE FROM ixxtab" & vbCrLf
        Qstr &= "WHERE AUTO_ID IN (" & vbCrLf
        Qstr &= "SELECT ixxtab.AUTO_ID FROM ixxtab" & vbCrLf
        Qstr &= "INNER JOIN Dublicates_IX" & vbCrLf
        Qstr &= "ON ixxtab.xid = Dublicates_IX.xid" & vbCrLf
        Qstr &= "AND ixxtab.id1 = Dublicates_IX.id1" & vbCrLf
        Qstr &= "AND ixxtab.id2 = Dublicates_IX.id2" & vbCrLf
        Qstr &= "AND ixxtab.AUTO_ID <> Dublicates_IX.AUTO_ID)" & vbCrLf

        Dim cmd As DbCommand = m_DataSource.Connection.CreateCommand
        cmd.CommandText = Qstr

        Return cmd.ExecuteNonQuery
    End Function

    Public Shared Function GetRKVViewDB() As Dictionary(Of String, String)
        Dim res As New Dictionary(Of String, String)
        ' Lists each database on the server that has a table named T_LIEGENSCHAFT, running one
        ' extra query per database. The name is used as both key and value.
        Dim QStr As String = "Select * From master.sys.databases"
        Dim Dt As DataTable = m_DataSource.RunQuery(QStr)
        If Dt IsNot Nothing Then
            For Each r As DataRow In Dt.Rows
                QStr = "select * From " & r("name").ToString & ".sys.tables where name = 'T_LIEGENSCHAFT'"
                If m_DataSource.RunQuery(QStr).Rows.Count > 0 Then
                    res.Add(r("name").ToString, r("name").ToString)
                End If
            Next
        End If
        Return res

    End Function

    Public Shared Function GetConfigEntries() As DataTable
        ' Description is always an empty string.
        Dim QStr As String = "select Default_Value, Name as Name, '' as Description from T_FM_PropertyService"
        Dim Dt As DataTable = m_DataSource.RunQuery(QStr)
        Return Dt
    End Function

    Public Shared Sub CheckUpdateIxuserTip()
        ' Runs spUpdateIxuserTip without parameters only when a procedure of type P or PC with
        ' that name exists.
        Dim QStr As String = "SELECT * FROM sys.objects WHERE object_id = OBJECT_ID(N'[spUpdateIxuserTip]') AND type in (N'P', N'PC')"
        Dim Dt As DataTable = m_DataSource.RunQuery(QStr)
        If Dt.Rows.Count > 0 Then
            Dim Params As New List(Of DbParameter)
            m_DataSource.ExcecuteProcedure("spUpdateIxuserTip", Params.ToArray)
        End If
    End Sub

#Region "import"

    Public Shared Function GetImport(exportUid As Guid) As DataTable
        ' Import history rows with this UID, passed as a parameter.
        Dim QStr As String = "SELECT * FROM ADS_Import_History where UID = @uid"
        Dim Params As New List(Of DbParameter)
        Params.Add(m_DataSource.GetNewParameter("@uid", exportUid))
        Dim Dt As DataTable = m_DataSource.RunQuery(QStr, Params.ToArray)
        Return Dt
    End Function

    Public Shared Function IsImported(exportUid As Guid) As Boolean
        Dim res As Boolean = False
        Dim Dt As DataTable = GetImport(exportUid)
        ' A Nothing table makes Dt?.Rows.Count Nothing, and the If treats that as not imported.
        If Dt?.Rows.Count > 0 Then
            res = True
        End If
        Return res
    End Function

    Public Shared Sub SetImport(exportUid As Guid, fileName As String, crdat As DateTime)
        ' IMPORT_DATE is the local time now. The RunQuery result is not used.
        Dim QStr As String = "INSERT INTO ADS_Import_History (UID,CRDAT,IMPORT_DATE,IMPORT_FILE) values (@uid,@crdat,@idat,@ifile)"
        Dim Params As New List(Of DbParameter)
        Params.Add(m_DataSource.GetNewParameter("@uid", exportUid))
        Params.Add(m_DataSource.GetNewParameter("@crdat", crdat))
        Params.Add(m_DataSource.GetNewParameter("@idat", Now))
        Params.Add(m_DataSource.GetNewParameter("@ifile", fileName))
        Dim Dt As DataTable = m_DataSource.RunQuery(QStr, Params.ToArray)
    End Sub

    Public Shared Function Get_Q_FM_LOG() As DataTable
        ' Login counts per uid for the last 7, 30 and 365 days, all measured from the one
        ' timestamp passed as @NOWDATE, so the three windows share the same end.
        Dim NOWDATE As DateTime = Date.Now
        Dim Qstr As String = ""
        Qstr &= "SELECT uid," & vbCrLf
        Qstr &= "sum(case when Date > DATEADD(DAY,-7,@NOWDATE) then 1 else 0 end) cnt7," & vbCrLf
        Qstr &= "sum(case when Date > DATEADD(DAY,-30,@NOWDATE) then 1 else 0 end) cnt30," & vbCrLf
        Qstr &= "sum(case when Date > DATEADD(DAY,-365,@NOWDATE) then 1 else 0 end) cnt365" & vbCrLf
        Qstr &= "FROM Q_FM_LOG" & vbCrLf
        Qstr &= "WHERE msg = 'Login'" & vbCrLf
        Qstr &= "group by uid" & vbCrLf
        Qstr &= "order by uid asc" & vbCrLf

        Return m_DataSource.RunQuery(Qstr, New DbParameter() {m_DataSource.GetNewParameter("@NOWDATE", NOWDATE)})
    End Function

    Public Shared Function GetSGAdminUsers() As DataTable
        ' Users in any group whose name contains 'sg admin', one row per such group.
        Dim Qstr As String = "select ixuser.ID as uid, ixuser.name as Username, ixGroup.name as Gruppenname" & vbCrLf
        Qstr &= "from ixUser" & vbCrLf
        Qstr &= "join ixXTab" & vbCrLf
        Qstr &= "ON ixUser.id = ixXTab.id1" & vbCrLf
        Qstr &= "join ixGroup" & vbCrLf
        Qstr &= "ON ixXTab.Id2 = ixGroup.Id" & vbCrLf
        Qstr &= "where" & vbCrLf
        Qstr &= "xid = 1 and" & vbCrLf
        Qstr &= "ixGroup.Name like '%sg admin%'" & vbCrLf
        Qstr &= "order by uid"

        Return m_DataSource.RunQuery(Qstr)

    End Function

    ''' <summary>
    ''' Gibt die Rechte der Gruppen eines Benutzers zurück
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetRightsForUsers() As DataTable
        ' '--' turns the rest of this SQL line into a comment, so only Id and ProvidedName are
        ' selected. There is one row per user, group and right, so a right reached through two
        ' groups appears twice.
        Dim Qstr As String = "select u.Id, sp.ProvidedName--, *" & vbCrLf
        Qstr &= "from ixUser u" & vbCrLf
        Qstr &= "inner join ixXTab xtu ON u.id = xtu.id1 and xtu.XId = 1" & vbCrLf
        Qstr &= "inner join ixGroup g on xtu.Id2 = g.Id " & vbCrLf
        Qstr &= "inner join ixXTab xtg ON g.id = xtg.Id1 and xtg.XId = 9" & vbCrLf
        Qstr &= "inner join T_RKVVSecPolicy sp on xtg.Id2 = sp.ID" & vbCrLf
        Qstr &= "where sp.ProvidedName like '%auftrag%' or sp.ProvidedName like '%ticket%'" & vbCrLf
        Qstr &= "order by u.Id"

        Return m_DataSource.RunQuery(Qstr)

    End Function

    ''' <summary>
    ''' These send plain BEGIN, COMMIT and ROLLBACK statements through RunQuery. They are separate
    ''' from the m_DataSource.BeginTransaction used in CopyToUserAssigns, and each Begin needs a
    ''' matching Commit or Rollback.
    ''' </summary>
    Public Shared Sub BeginTransaction()
        m_DataSource.RunQuery("BEGIN TRANSACTION")
    End Sub

    Public Shared Sub CommitTransaction()
        m_DataSource.RunQuery("COMMIT")
    End Sub

    Public Shared Sub RollbackTransacion()
        m_DataSource.RunQuery("ROLLBACK TRANSACTION")
    End Sub

#End Region

End Class
