Namespace Global.Sydadex.[Shared]

    ''' <summary>
    ''' Writes plain text lines to Sydadex.log beside the application (AppContext.BaseDirectory).
    ''' LoggerType.None writes nothing; every other logger writes to the same file.
    ''' </summary>
    Public NotInheritable Class Log

        ''' <summary>
        ''' Info and Information share the value 1, so they are the same level.
        ''' </summary>
        Public Enum LevelType
            Debug = 0
            Info = 1
            Information = 1
            Log = 2
        End Enum

        ''' <summary>
        ''' Only None changes what happens. File, Application and Database (or DB) all append to the
        ''' same file, and only the name written into the line differs.
        ''' </summary>
        Public Enum LoggerType
            None = 0
            File = 1
            Application = 2
            Database = 3
            DB = 3
        End Enum

        ''' <summary>
        ''' The lock keeps appends from different threads of this process from interleaving their
        ''' lines.
        ''' </summary>
        Private Shared ReadOnly _Lock As New Object

        ''' <summary>
        ''' The path is fixed when the class is initialised, from the application's base directory.
        ''' </summary>
        Private Shared ReadOnly _LogFileName As String = IO.Path.Combine(AppContext.BaseDirectory, "Sydadex.log")

        Public Shared Sub WriteLog(Optional ByVal Level As LevelType = LevelType.Info, Optional ByVal Logger As LoggerType = LoggerType.File,
                                   Optional ByVal Message As String = Nothing, Optional ByVal Ex As Exception = Nothing, Optional ByVal Data As Object = Nothing)
            ' A Nothing Message leaves the text part of the line empty.
            WriteLine(Level, Logger, Message)
        End Sub

        ''' <summary>Logs a stored procedure call: the title, then each parameter as name=value.</summary>
        Public Shared Sub WriteSPLog(Optional ByVal Level As LevelType = LevelType.Info, Optional ByVal Logger As LoggerType = LoggerType.File,
                                     Optional ByVal Title As String = Nothing, Optional ByVal ParamNames As String() = Nothing,
                                     Optional ByVal ParamValues As Object() = Nothing, Optional ByVal Ex As Exception = Nothing)
            ' A Nothing Title gives an empty builder, so the line then starts with the space
            ' before the first parameter.
            Dim Text As New Text.StringBuilder(Title)
            If ParamNames IsNot Nothing Then
                For i As Integer = 0 To ParamNames.Length - 1
                    ' Names and values pair by position, and a name with no value prints NULL. For
                    ' example, names {"@ID","@Codice"} with values {5} give " @ID=5 @Codice=NULL".
                    Text.AppendFormat(" {0}={1}", ParamNames(i),
                                      If(ParamValues IsNot Nothing AndAlso i < ParamValues.Length, FormatValue(ParamValues(i)), "NULL"))
                Next
            End If
            WriteLine(Level, Logger, Text.ToString)
        End Sub

        Private Shared Function FormatValue(ByVal Value As Object) As String
            If Value Is Nothing OrElse IsDBNull(Value) Then Return "NULL"
            ' Byte arrays such as row versions print as 0x followed by uppercase hex. Other values
            ' use the invariant culture, so 1.5D prints "1.5" in any locale.
            If TypeOf Value Is Byte() Then Return "0x" & Convert.ToHexString(CType(Value, Byte()))
            Return Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
        End Function

        Private Shared Sub WriteLine(ByVal Level As LevelType, ByVal Logger As LoggerType, ByVal Text As String)
            If Logger = LoggerType.None Then Return
            ' Each line holds the local time with milliseconds, the level name, the logger name
            ' and the text, and ends with a newline.
            Dim Line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2} {3}{4}", Now, Level, Logger, Text, Environment.NewLine)
            SyncLock _Lock
                ' AppendAllText creates the file when it is missing and opens and closes it for
                ' every line.
                IO.File.AppendAllText(_LogFileName, Line)
            End SyncLock
        End Sub

    End Class

End Namespace
