Namespace My
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Application-scoped, so it is read-only at run time and changes only through the
    ''' configuration file; the default separator is a semicolon.
    ''' </summary>
    <Global.System.Configuration.ApplicationScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute(";")>
    Public ReadOnly Property EmailSeperator As String
        Get
            ' The indexer looks the value up by the exact key "EmailSeperator", spelled as the
            ' property is, and returns it as Object. The value comes from the configuration file,
            ' or is the semicolon default when no entry exists. A key that differs from the
            ' declared setting name makes the base class throw instead of returning Nothing.
            Return CType(Me("EmailSeperator"), String)
        End Get
    End Property

    ''' <summary>
    ''' User-scoped values are kept per user and persist only after Save is called; a first run
    ''' reads the default 0.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property LastHeight() As Double
        Get
            ' The first read through the indexer loads every property for the current user. The
            ' default string "0" is converted to the Double 0.0, so callers see 0 and not Nothing
            ' until a real size is stored.
            Return CType(Me("LastHeight"), Double)
        End Get
        Set(value As Double)
            ' Assigning through the indexer only changes the in-memory value. Because the value is
            ' a Double, any finite number is kept, including 0 and negatives, since nothing here
            ' checks the range.
            Me("LastHeight") = value
        End Set
    End Property

    ''' <summary>
    ''' Holds the counterpart of LastHeight. It has the same per-user scope, the same "0" default
    ''' and the same read and write path through the base indexer.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property LastWidth() As Double
        Get
            ' Returns 0.0 on a first run, the same as LastHeight, so a caller cannot tell an
            ' unsaved width from a stored width of zero.
            Return CType(Me("LastWidth"), Double)
        End Get
        Set(value As Double)
            ' The value stays in memory until Save runs on this settings instance. Changing
            ' LastWidth without LastHeight can leave a stored pair from two different moments.
            Me("LastWidth") = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a per-user zoom factor. Its "0" default means a first run reads 0.0, which is not a
    ''' usable scale for any code that multiplies by it.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property ZoomValue() As Double
        Get
            ' Converts the boxed setting to Double. A stored value that the Double converter
            ' cannot parse fails when the settings load, not here.
            Return CType(Me("ZoomValue"), Double)
        End Get
        Set(value As Double)
            ' Accepts any Double without a range check, so limits on the zoom have to be enforced
            ' by whoever sets it.
            Me("ZoomValue") = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as Integer rather than the WPF WindowState enum, where 0 is Normal, 1 Minimized and 2
    ''' Maximized.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("0")>
    Public Property WindowState() As Integer
        Get
            ' Converting this Integer to the WindowState enum works by value, so a stored 2
            ' becomes Maximized. A value outside 0 to 2 is still returned as it is, because
            ' nothing here checks it.
            Return CType(Me("WindowState"), Integer)
        End Get
        Set(value As Integer)
            ' Stores the plain Integer. Writing a minimized state here means a later read returns
            ' 1, exactly as stored.
            Me("WindowState") = value
        End Set
    End Property

    ''' <summary>
    ''' User-scoped and writable, so a stored copy of this script replaces the default below for
    ''' that user.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute(vbCrLf &
        "IF NOT EXISTS(SELECT * FROM INFORMATION_SCHEMA.TABLES WHERE TABLE_NAME= 'T_FM_CHANGETRACKING')" & vbCrLf &
        "CREATE TABLE T_FM_CHANGETRACKING" & vbCrLf &
        "(" & vbCrLf &
        "AuditID [int]IDENTITY(1,1) NOT NULL," & vbCrLf &
        "[Type] char(1), " & vbCrLf &
        "TableName nvarchar(128), " & vbCrLf &
        "PrimaryKeyField nvarchar(2000), " & vbCrLf &
        "PrimaryKeyValue nvarchar(2000), " & vbCrLf &
        "FieldName nvarchar(128), " & vbCrLf &
        "OldValue nvarchar(2000), " & vbCrLf &
        "NewValue nvarchar(2000), " & vbCrLf &
        "UpdateDate datetime DEFAULT (GetDate()), " & vbCrLf &
        "UserName nvarchar(128)" & vbCrLf &
        ")" & vbCrLf &
        ";" & vbCrLf &
        vbCrLf &
        vbCrLf &
        "SET NOCOUNT ON;" & vbCrLf &
        vbCrLf &
        "DECLARE @sql nvarchar(max), @TABLE_NAME sysname, @SCHEMA_NAME sysname" & vbCrLf &
        "SELECT @TABLE_NAME=MIN(TABLE_NAME) " & vbCrLf &
        "FROM INFORMATION_SCHEMA.Tables " & vbCrLf &
        "WHERE " & vbCrLf &
        "TABLE_TYPE= 'BASE TABLE' " & vbCrLf &
        "AND TABLE_NAME in (@TriggerTable)" & vbCrLf &
        "AND TABLE_NAME!= 'Audit'" & vbCrLf &
        vbCrLf &
        "--AND TABLE_NAME!= 'sysdiagrams'" & vbCrLf &
        "--AND TABLE_NAME!= 'Audit'" & vbCrLf &
        vbCrLf &
        "SELECT @SCHEMA_NAME = TABLE_SCHEMA" & vbCrLf &
        "from INFORMATION_SCHEMA.TABLES" & vbCrLf &
        "WHERE TABLE_NAME = @TABLE_NAME" & vbCrLf &
        vbCrLf &
        vbCrLf &
        "WHILE @TABLE_NAME IS NOT NULL" & vbCrLf &
        "BEGIN" & vbCrLf &
        vbTab & "EXEC('IF OBJECT_ID (''' + @SCHEMA_NAME + '_' + @TABLE_NAME+ '_ChangeTracking'', ''TR'') IS NOT NULL DROP TRIGGER ' + @SCHEMA_NAME + '_' + @TABLE_NAME+ '_ChangeTracking')" & vbCrLf &
        vbCrLf &
        vbTab & "SELECT @sql = " & vbCrLf &
        vbTab & "'create trigger ' + @SCHEMA_NAME + '_' + @TABLE_NAME+ '_ChangeTracking on ' + @SCHEMA_NAME + '.' + @TABLE_NAME+ ' for insert, update, delete" & vbCrLf &
        vbTab & "as" & vbCrLf &
        vbTab & "BEGIN TRY" & vbCrLf &
        vbTab & "declare @bit int ," & vbCrLf &
        vbTab & "@field int ," & vbCrLf &
        vbTab & "@maxfield int ," & vbCrLf &
        vbTab & "@char int ," & vbCrLf &
        vbTab & "@fieldname nvarchar(128) ," & vbCrLf &
        vbTab & "@TableName nvarchar(128) ," & vbCrLf &
        vbTab & "@PKCols nvarchar(1000) ," & vbCrLf &
        vbTab & "@sql nvarchar(2000), " & vbCrLf &
        vbTab & "@UpdateDate varchar(21) ," & vbCrLf &
        vbTab & "@UserName nvarchar(128) ," & vbCrLf &
        vbTab & "@Type char(1) ," & vbCrLf &
        vbTab & "@PKFieldSelect nvarchar(1000)," & vbCrLf &
        vbTab & "@PKValueSelect nvarchar(1000)" & vbCrLf &
        vbTab & "select @TableName = ''' + @TABLE_NAME+ '''" & vbCrLf &
        vbTab & "select @UserName = HOST_NAME() ," & vbCrLf &
        vbTab & "@UpdateDate = convert(varchar(8), getdate(), 112) + '' '' + convert(varchar(12), getdate(), 114)" & vbCrLf &
        vbTab & "if exists (select * from inserted)" & vbCrLf &
        vbTab & vbTab & "if exists (select * from deleted)" & vbCrLf &
        vbTab & vbTab & vbTab & "select @Type = ''U''" & vbCrLf &
        vbTab & vbTab & "else" & vbCrLf &
        vbTab & vbTab & vbTab & "select @Type = ''I''" & vbCrLf &
        vbTab & "else" & vbCrLf &
        vbTab & vbTab & "select @Type = ''D''" & vbCrLf &
        vbTab & "select * into #ins from inserted" & vbCrLf &
        vbTab & "select * into #del from deleted" & vbCrLf &
        vbTab & "-- Get primary key columns for full outer join" & vbCrLf &
        vbTab & "select @PKCols = case when @PKCols is null then '' on'' else @PKCols + '' and'' end + '' i.['' + c.COLUMN_NAME + ''] = d.['' + c.COLUMN_NAME + '']''" & vbCrLf &
        vbTab & "from INFORMATION_SCHEMA.TABLE_CONSTRAINTS pk ," & vbCrLf &
        vbTab & "INFORMATION_SCHEMA.KEY_COLUMN_USAGE c" & vbCrLf &
        vbTab & "where pk.TABLE_NAME = @TableName" & vbCrLf &
        vbTab & "and CONSTRAINT_TYPE = ''PRIMARY KEY''" & vbCrLf &
        vbTab & "and c.TABLE_NAME = pk.TABLE_NAME" & vbCrLf &
        vbTab & "and c.CONSTRAINT_NAME = pk.CONSTRAINT_NAME" & vbCrLf &
        vbTab & "select @PKFieldSelect = case when @PKFieldSelect is null then '''' else  '' + '' end  + '''''''' + COLUMN_NAME + '''''''' " & vbCrLf &
        vbTab & "from INFORMATION_SCHEMA.TABLE_CONSTRAINTS pk ," & vbCrLf &
        vbTab & "INFORMATION_SCHEMA.KEY_COLUMN_USAGE c" & vbCrLf &
        vbTab & "where pk.TABLE_NAME = @TableName" & vbCrLf &
        vbTab & "and CONSTRAINT_TYPE = ''PRIMARY KEY''" & vbCrLf &
        vbTab & "and c.TABLE_NAME = pk.TABLE_NAME" & vbCrLf &
        vbTab & "and c.CONSTRAINT_NAME = pk.CONSTRAINT_NAME" & vbCrLf &
        vbTab & "select @PKValueSelect = case when @PKValueSelect is null then '''' else ''+'' end  + ''convert(varchar(100), coalesce(i.['' + COLUMN_NAME + ''],d.['' + COLUMN_NAME + '']))''" & vbCrLf &
        vbTab & "from INFORMATION_SCHEMA.TABLE_CONSTRAINTS pk ,    " & vbCrLf &
        vbTab & "INFORMATION_SCHEMA.KEY_COLUMN_USAGE c   " & vbCrLf &
        vbTab & "where  pk.TABLE_NAME = @TableName   " & vbCrLf &
        vbTab & "and CONSTRAINT_TYPE = ''PRIMARY KEY''   " & vbCrLf &
        vbTab & "and c.TABLE_NAME = pk.TABLE_NAME   " & vbCrLf &
        vbTab & "and c.CONSTRAINT_NAME = pk.CONSTRAINT_NAME " & vbCrLf &
        vbTab & "if @PKCols is null" & vbCrLf &
        vbTab & "begin" & vbCrLf &
        vbTab & vbTab & "raiserror(''no PK on table %s'', 16, -1, @TableName)" & vbCrLf &
        vbTab & vbTab & "return'" & vbCrLf &
        vbCrLf &
        "select @sql = @sql + '" & vbCrLf &
        vbTab & "end" & vbCrLf &
        vbTab & "select @field = 0, @maxfield = max(COLUMNPROPERTY(object_id(table_schema + ''.'' + table_name), column_name, ''ColumnId''))  from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = @TableName" & vbCrLf &
        vbTab & "while @field < @maxfield" & vbCrLf &
        vbTab & "begin" & vbCrLf &
        vbTab & vbTab & "select @field = min(COLUMNPROPERTY(object_id(table_schema + ''.'' + table_name), column_name, ''ColumnId''))  from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = @TableName and COLUMNPROPERTY(object_id(table_schema + ''.'' + table_name), column_name, ''ColumnId'')  > @field" & vbCrLf &
        vbTab & vbTab & "select @bit = (@field - 1 ) % 8 + 1" & vbCrLf &
        vbTab & vbTab & "select @bit = power(2,@bit - 1)" & vbCrLf &
        vbTab & vbTab & "select @char = ((@field - 1) / 8) + 1" & vbCrLf &
        vbTab & vbTab & "if substring(COLUMNS_UPDATED(),@char, 1) & @bit > 0 or @Type in (''I'',''D'')" & vbCrLf &
        vbTab & vbTab & "begin" & vbCrLf &
        vbTab & vbTab & vbTab & "select @fieldname = COLUMN_NAME from INFORMATION_SCHEMA.COLUMNS where TABLE_NAME = @TableName and COLUMNPROPERTY(object_id(table_schema + ''.'' + table_name), column_name, ''ColumnId'') = @field" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = ''insert T_FM_CHANGETRACKING (Type, TableName, PrimaryKeyField, PrimaryKeyValue, FieldName, OldValue, NewValue, UpdateDate, UserName)''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '' select '''''' + @Type + ''''''''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '','''''' + @TableName + ''''''''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '','' + @PKFieldSelect" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '','' + @PKValueSelect" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '',''''['' + @fieldname + '']''''''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '',convert(varchar(1000),d.['' + @fieldname + ''])''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '',convert(varchar(1000),i.['' + @fieldname + ''])''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '','''''' + @UpdateDate + ''''''''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '','''''' + @UserName + ''''''''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '' from #ins i full outer join #del d''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + @PKCols" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '' where i.['' + @fieldname + ''] <> d.['' + @fieldname +'']''" & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '' or (i.['' + @fieldname + ''] is null and  d.['' + @fieldname + ''] is not null)'' " & vbCrLf &
        vbTab & vbTab & vbTab & "select @sql = @sql + '' or (i.['' + @fieldname + ''] is not null and  d.['' + @fieldname + ''] is null)'' '" & vbCrLf &
        "select @sql = @sql + '" & vbCrLf &
        vbTab & vbTab & vbTab & "exec (@sql)" & vbCrLf &
        vbTab & vbTab & "end" & vbCrLf &
        vbTab & "end" & vbCrLf &
        vbTab & "--select 1/0" & vbCrLf &
        vbTab & "END TRY '" & vbCrLf &
        vbTab & "select @sql =" & vbCrLf &
        vbTab & "@sql +" & vbCrLf &
        vbTab & "'BEGIN CATCH" & vbCrLf &
        vbTab & vbTab & "insert into T_FM_History_Table_Error (SchemaName,TableName,TriggerTable,Error,[Date]) values ('''+ @SCHEMA_NAME + ''',''' + @TABLE_NAME + ''',''' + @TriggerTable + ''',(Select ERROR_MESSAGE()),GETDATE())" & vbTab & vbCrLf &
        vbTab & "END CATCH;'" & vbCrLf &
        vbTab & "EXEC(@sql)" & vbCrLf &
        vbTab & "SELECT @TABLE_NAME= MIN(TABLE_NAME) FROM INFORMATION_SCHEMA.Tables " & vbCrLf &
        vbTab & "WHERE TABLE_NAME > @TABLE_NAME" & vbCrLf &
        vbTab & "AND TABLE_TYPE= 'BASE TABLE' " & vbCrLf &
        vbTab & "AND TABLE_NAME in (@TriggerTable)" & vbCrLf &
        vbTab & "AND TABLE_NAME!= 'Audit'" & vbCrLf &
        vbCrLf &
        vbTab & "SELECT @SCHEMA_NAME = TABLE_SCHEMA" & vbCrLf &
        vbTab & "from INFORMATION_SCHEMA.TABLES" & vbCrLf &
        vbTab & "WHERE TABLE_NAME = @TABLE_NAME" & vbCrLf &
        vbCrLf &
        "END")>
    Public Property CreateTrigger() As String
        Get
            Return CType(Me("CreateTrigger"), String)
        End Get
        Set(value As String)
            ' For updates, a column is logged only if its bit in COLUMNS_UPDATED() is set. The
            ' byte is (id-1)/8+1 and the bit is 2^((id-1)%8), so column 10 checks byte 2 with mask
            ' 2. Inserts and deletes log every column. Each logged column becomes a dynamic insert
            ' per row where the old and new values differ or exactly one of them is null. The row
            ' holds the HOST_NAME() machine name and a yyyymmdd hh:mi:ss:mmm string. A replacement
            ' script must keep the doubled quotes at each nesting level and the
            ' T_FM_History_Table_Error insert used by CATCH.
            Me("CreateTrigger") = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a per-user Boolean flag. Its "True" default string is parsed by the Boolean converter,
    ''' so a first run reads True.
    ''' </summary>
    <Global.System.Configuration.UserScopedSettingAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Configuration.DefaultSettingValueAttribute("True")>
    Public Property UseAllLanguages() As Boolean
        Get
            ' Reads the flag through the same indexer. A stored copy written earlier through the
            ' setter takes precedence over the True default.
            Return CType(Me("UseAllLanguages"), Boolean)
        End Get
        Set(value As Boolean)
            ' The assigned flag takes effect at once for later reads in this session and persists
            ' only once the settings are saved.
            Me("UseAllLanguages") = value
        End Set
    End Property

End Class
End Namespace
