' Colours SQL text in an ExtendedRichTextBox by running case-insensitive, multiline regular
' expressions over its Text and setting the selection colour of each match. Highlight is the entry
' point. It runs the passes between BeginUpdate and EndUpdate in a fixed order: data types,
' functions, keywords, operators, strings, then comments. Each pass repaints whatever it matches,
' so a later pass wins over an earlier one. A keyword inside a string or comment therefore ends up
' in the string or comment colour. The six colour properties are read as each pass runs, and the
' selection is moved to the start afterwards.
Imports System.Drawing
Imports System.Text.RegularExpressions

Public Class SqlHighlighter
    Implements IHighlighter

#Region "Private Methods"

    ''' <summary>
    ''' Shared worker behind every pass: finds all matches of pattern in the box's full Text and
    ''' colours each one by selecting it. It leaves the last match selected, which is why Highlight
    ''' resets the selection at the end.
    ''' </summary>
    Private Shared Sub HighlightPattern(ByVal textBox As ExtendedRichTextBox, ByVal color As Color, ByVal pattern As String)
        Const options As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.Multiline
        Dim matches As MatchCollection = Regex.Matches(textBox.Text, pattern, options)
        For Each match As Match In matches
            ' Groups(0) is the whole match and holds a single capture, so this inner loop colours
            ' each match exactly once.
            For Each capture As Capture In match.Groups(0).Captures
                ' Example: for the text "SELECT a" and the keyword pattern, the match has Index 0
                ' and Length 6, so characters 0 to 5 are selected and coloured.
                textBox.Select(capture.Index, capture.Length)
                textBox.SelectionColor = color
            Next
        Next
    End Sub


    Private Sub HighlightComments(ByVal textBox As ExtendedRichTextBox)
        ' Comments: /*  */ and --
        HighlightPattern(textBox, CommentsColor, "(\/\*[\s\S]*?\*\/)|(--.*)")
    End Sub


    ''' <summary>
    ''' The lookbehind requires a line start or a non-word character before the name, and the
    ''' lookahead requires a line end or a non-word character after it. For example, "int" inside
    ''' "print" is skipped because "r" is a word character.
    ''' </summary>
    Private Sub HighlightDataTypes(ByVal textBox As ExtendedRichTextBox)
        ' Data types
        HighlightPattern(textBox, DataTypesColor, "(?<=(^|\W))(bigint|binary|bit|char|cursor|datetime|decimal|float|image|int|money|nchar|ntext|numeric|nvarchar|real|rowversion|smalldatetime|smallint|smallmoney|sql_variant|sysname|table|text|timestamp|tinyint|uniqueidentifier|varbinary|varchar)(?=($|\W))")
    End Sub


    ''' <summary>
    ''' PATINDEX is listed in both the string and the text-and-image groups; both use
    ''' FunctionsColor, so the second pass only repaints it the same.
    ''' </summary>
    Private Sub HighlightFunctions(ByVal textBox As ExtendedRichTextBox)
        ' Configuration functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(@@DATEFIRST|@@DBTS|@@LANGID|@@LANGUAGE|@@LOCK_TIMEOUT|@@MAX_CONNECTIONS|@@MAX_PRECISION|@@NESTLEVEL|@@OPTIONS|@@REMSERVER|@@SERVERNAME|@@SERVICENAME|@@SPID|@@TEXTSIZE|@@VERSION)(?=($|\W))")

        ' Cursor functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(@@CURSOR_ROWS|CURSOR_STATUS|@@FETCH_STATUS)(?=($|\W))")

        ' Date and time functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(DATEADD|DATEDIFF|DATENAME|DATEPART|DAY|GETDATE|GETUTCDATE|MONTH|YEAR)(?=($|\W))")

        ' Mathematical functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(ABS|ACOS|ASIN|ATAN|ATN2|CEILING|COS|COT|DEGREES|EXP|FLOOR|LOG|LOG10|PI|POWER|RADIANS|RAND|ROUND|SIGN|SIN|SQUARE|SQRT|TAN)(?=($|\W))")

        ' Metadata functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(COL_LENGTH|COL_NAME|COLUMNPROPERTY|DATABASEPROPERTY|DATABASEPROPERTYEX|DB_ID|DB_NAME|FILE_ID|FILE_NAME|FILEGROUP_ID|FILEGROUP_NAME|FILEGROUPPROPERTY|FILEPROPERTY|FULLTEXTCATALOGPROPERTY|FULLTEXTSERVICEPROPERTY|INDEX_COL|INDEXKEY_PROPERTY|INDEXPROPERTY|OBJECT_ID|OBJECT_NAME|OBJECTPROPERTY|@@PROCID|SQL_VARIANT_PROPERTY|TYPEPROPERTY)(?=($|\W))")

        ' Security functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(HAS_DBACCESS|IS_MEMBER|IS_SRVROLEMEMBER|SUSER_SID|SUSER_SNAME|USER_ID|USER)(?=($|\W))")

        ' String functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(ASCII|CHARINDEX|DIFFERENCE|LEFT|LEN|LOWER|LTRIM|PATINDEX|REPLACE|QUOTENAME|REPLICATE|REVERSE|RIGHT|RTRIM|SOUNDEX|SPACE|STR|STUFF|SUBSTRING|UNICODE|UPPER)(?=($|\W))")

        ' System functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(APP_NAME|CASE|CAST|COALESCE|COLLATIONPROPERTY|CONVERT|CURRENT_TIMESTAMP|CURRENT_USER|DATALENGTH|@@ERROR|FORMATMESSAGE|GETANSINULL|HOST_ID|HOST_NAME|IDENT_CURRENT|IDENT_INCR|IDENT_SEED|@@IDENTITY|ISDATE|ISNULL|ISNUMERIC|NEWID|NULLIF|PARSENAME|PERMISSIONS|@@ROWCOUNT|ROWCOUNT_BIG|SCOPE_IDENTITY|SERVERPROPERTY|SESSIONPROPERTY|SESSION_USER|STATS_DATE|SYSTEM_USER|@@TRANCOUNT|USER_NAME)(?=($|\W))")

        ' System statistical functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(@@CONNECTIONS|@@CPU_BUSY|@@IDLE|@@IO_BUSY|@@PACKET_ERRORS|@@PACK_RECEIVED|@@PACK_SENT|@@TIMETICKS|@@TOTAL_ERRORS|@@TOTAL_READ|@@TOTAL_WRITE)(?=($|\W))")

        ' Text and image functions
        HighlightPattern(textBox, FunctionsColor, "(?<=(^|\W))(PATINDEX|TEXTPTR|TEXTVALID)(?=($|\W))")
    End Sub


    ''' <summary>
    ''' Runs after data types and functions, so TABLE and CURSOR, which also appear in the data-type
    ''' list, finish in KeywordsColor.
    ''' </summary>
    Private Sub HighlightKeywords(ByVal textBox As ExtendedRichTextBox)
        ' Whole SQL language
        HighlightPattern(textBox, KeywordsColor, "(?<=(^|\W))(ADD|ALTER|AS|ASC|AUTHORIZATION|BACKUP|BEGIN|BREAK|BROWSE|BULK|BY|CASCADE|CHECK|CHECKPOINT|CLOSE|CLUSTERED|COLLATE|COLUMN|COMMIT|COMPUTE|CONSTRAINT|CONTAINS|CONTAINSTABLE|CONTINUE|CREATE|CURRENT|CURRENT_DATE|CURRENT_TIME|CURSOR|DATABASE|DBCC|DEALLOCATE|DECLARE|DEFAULT|DELETE|DENY|DESC|DISK|DISTINCT|DISTRIBUTED|DOUBLE|DROP|DUMMY|DUMP|ELSE|END|ERRLVL|ESCAPE|EXCEPT|EXEC|EXECUTE|EXIT|FETCH|FILE|FILLFACTOR|FOR|FOREIGN|FREETEXT|FREETEXTTABLE|FROM|FUNCTION|GOTO|GRANT|GROUP|HAVING|HOLDLOCK|IDENTITY_INSERT|IDENTITYCOL|IF|INDEX|INSERT|INTERSECT|INTO|IS|KEY|KILL|LINENO|LOAD|NATIONAL|NOCHECK|NONCLUSTERED|OF|OFF|OFFSETS|ON|OPEN|OPENDATASOURCE|OPENQUERY|OPENROWSET|OPENXML|OPTION|ORDER|OUTPUT|OVER|PERCENT|PLAN|PRECISION|PRIMARY|PRINT|PROC|PROCEDURE|PUBLIC|RAISERROR|READ|READTEXT|RECONFIGURE|REFERENCES|REPLICATION|RESTORE|RESTRICT|RETURN|REVOKE|ROLLBACK|ROWGUIDCOL|RULE|SAVE|SCHEMA|SELECT|SET|SETUSER|SHUTDOWN|STATISTICS|TABLE|THEN|TO|TOP|TRAN|TRANSACTION|TRIGGER|TRUNCATE|TSEQUAL|UNION|UNIQUE|UPDATE|UPDATETEXT|USE|VALUES|VARYING|VIEW|WAITFOR|WHEN|WHERE|WHILE|WITH|WRITETEXT)(?=($|\W))")
    End Sub


    ''' <summary>
    ''' Alternation tries the one-character alternatives first, so "&gt;=" is matched as "&gt;" and
    ''' then "=". Since every character gets the same colour, how the text splits makes no
    ''' difference.
    ''' </summary>
    Private Sub HighlightOperators(ByVal textBox As ExtendedRichTextBox)
        ' Arithmetic operators
        HighlightPattern(textBox, OperatorsColor, "\+|\-|\*|\/|\%")
        ' Bitwise operators
        HighlightPattern(textBox, OperatorsColor, "\&|\||\^")
        ' Comparison operators
        HighlightPattern(textBox, OperatorsColor, "\=|\>|\<|\>\=|\<\=|\<\>|\!\=|\!\<|\!\>")
        ' Logical operators
        HighlightPattern(textBox, OperatorsColor, "(?<=(^|\W))(ALL|AND|ANY|BETWEEN|EXISTS|IN|LIKE|NOT|OR|SOME)(?=($|\W))")
        ' Unary operators
        HighlightPattern(textBox, OperatorsColor, "\+|\-|\~")
        ' Other join operators
        HighlightPattern(textBox, OperatorsColor, "(?<=(^|\W))(CROSS|FULL|INNER|JOIN|OUTER)(?=($|\W))")
        ' Other operators
        HighlightPattern(textBox, OperatorsColor, "\(|\)|\,|\.")
        ' The word edges keep "ISNULL" from being partly recoloured, because the "S" before NULL
        ' is a word character; ISNULL keeps its function colour.
        HighlightPattern(textBox, OperatorsColor, "(?<=(^|\W))NULL(?=($|\W))")
    End Sub


    Private Sub HighlightStrings(ByVal textBox As ExtendedRichTextBox)
        ' Lazy, and "." does not cross a line break, so a literal is matched within one line from
        ' one quote to the next. For example, "'it''s'" yields "'it'" and "'s'", which together
        ' cover every character.
        HighlightPattern(textBox, StringsColor, "'.*?'")
    End Sub

#End Region


#Region "Public Methods"

    ''' <summary>
    ''' Throws ArgumentNullException when textBox is Nothing, before any update is started.
    ''' </summary>
    Public Overridable Sub Highlight(ByVal textBox As ExtendedRichTextBox) Implements IHighlighter.Highlight
        If textBox Is Nothing Then
            Throw New ArgumentNullException()
        End If

        ' The Finally pairs EndUpdate with BeginUpdate even if a pass throws partway.
        Try
            textBox.BeginUpdate()

            HighlightDataTypes(textBox)
            HighlightFunctions(textBox)
            HighlightKeywords(textBox)
            HighlightOperators(textBox)
            HighlightStrings(textBox)
            HighlightComments(textBox)

        Finally
            textBox.EndUpdate()
        End Try

        ' Collapses the selection left by the last coloured match to the start of the text.
        textBox.Select(0, 0)
    End Sub

#End Region


#Region "Private Members"

    ''' <summary>
    ''' Default colours; data types and keywords share Blue, so the overlap between those passes is
    ''' not visible unless one colour is changed.
    ''' </summary>
    Private _commentsColor As Color = Color.Green
    Private _dataTypesColor As Color = Color.Blue
    Private _functionsColor As Color = Color.Fuchsia
    Private _keywordsColor As Color = Color.Blue
    Private _operatorsColor As Color = Color.Gray
    Private _stringsColor As Color = Color.Red

#End Region


#Region "Public Properties"

    ''' <summary>
    ''' The colour properties are Overridable, and each pass reads them through the property, so a
    ''' subclass override takes effect on the next Highlight call.
    ''' </summary>
    Public Overridable Property CommentsColor() As Color
        Get
            Return _commentsColor
        End Get
        Set(ByVal value As Color)
            _commentsColor = value
        End Set
    End Property


    Public Overridable Property DataTypesColor() As Color
        Get
            Return _dataTypesColor
        End Get
        Set(ByVal value As Color)
            _dataTypesColor = value
        End Set
    End Property


    Public Overridable Property FunctionsColor() As Color
        Get
            Return _functionsColor
        End Get
        Set(ByVal value As Color)
            _functionsColor = value
        End Set
    End Property


    Public Overridable Property KeywordsColor() As Color
        Get
            Return _keywordsColor
        End Get
        Set(ByVal value As Color)
            _keywordsColor = value
        End Set
    End Property


    Public Overridable Property OperatorsColor() As Color
        Get
            Return _operatorsColor
        End Get
        Set(ByVal value As Color)
            _operatorsColor = value
        End Set
    End Property


    Public Overridable Property StringsColor() As Color
        Get
            Return _stringsColor
        End Get
        Set(ByVal value As Color)
            _stringsColor = value
        End Set
    End Property

#End Region
End Class
