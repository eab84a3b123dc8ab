' Stand-in for the GaldeLio.Common6 library, which can't be had here: the shared helpers, the
' debug log, metrics (recorded in the debug log, nothing contacted), progress and SQL helpers.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Runtime.CompilerServices

Namespace GaldeLio.Common6

    Public Module CommonMethods

        ''' <summary>
        ''' The value after "switch" and "separator" in text, up to the next "terminator"; a quoted
        ''' value is taken whole without its quotes. "" when the switch is absent.
        ''' </summary>
        Public Function GetStringSection2(text As String, switch As String, separator As String, caseSensitive As Boolean,
                                          terminator As String, trimValue As Boolean) As String
            If String.IsNullOrEmpty(text) Then Return ""
            Dim comparison = If(caseSensitive, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            Dim key = switch & separator
            Dim start = text.IndexOf(key, comparison)
            If start < 0 Then Return ""
            start += key.Length
            Dim value As String
            If start < text.Length AndAlso text(start) = """"c Then
                Dim closing = text.IndexOf(""""c, start + 1)
                value = If(closing < 0, text.Substring(start + 1), text.Substring(start + 1, closing - start - 1))
            Else
                Dim ending = text.IndexOf(terminator, start, comparison)
                value = If(ending < 0, text.Substring(start), text.Substring(start, ending - start))
            End If
            Return If(trimValue, value.Trim(), value)
        End Function

        Public Function CheckFileExists(fileName As String) As Boolean
            Return Not String.IsNullOrWhiteSpace(fileName) AndAlso File.Exists(fileName)
        End Function

        ''' <summary>Makes the directory when it is missing; False when it cannot be made.</summary>
        Public Function CreateDirectory(path As String, silent As Boolean) As Boolean
            Try
                Directory.CreateDirectory(path)
                Return True
            Catch ex As Exception
                ReportError($"creating the directory '{path}'", ex, silent)
                Return False
            End Try
        End Function

        Public Function GetApplicationInformationalVersion(full As Boolean) As String
            Dim assembly = Reflection.Assembly.GetEntryAssembly()
            Dim version = assembly?.GetCustomAttributes(GetType(Reflection.AssemblyInformationalVersionAttribute), False).
                OfType(Of Reflection.AssemblyInformationalVersionAttribute)().FirstOrDefault()?.InformationalVersion
            If version Is Nothing Then version = assembly?.GetName().Version?.ToString()
            If Not full AndAlso version IsNot Nothing AndAlso version.Contains("+"c) Then version = version.Substring(0, version.IndexOf("+"c))
            Return If(version, "")
        End Function

        Public Function GetApplicationTitle() As String
            Dim assembly = Reflection.Assembly.GetEntryAssembly()
            Dim title = assembly?.GetCustomAttributes(GetType(Reflection.AssemblyTitleAttribute), False).
                OfType(Of Reflection.AssemblyTitleAttribute)().FirstOrDefault()?.Title
            Return If(String.IsNullOrEmpty(title), If(assembly?.GetName().Name, "GaldeLio"), title)
        End Function

        ''' <summary>The hour of the week counted from Monday 00:00, 0 to 167.</summary>
        Public Function GetHourInWeek(value As DateTime) As Integer
            Dim day = (CInt(value.DayOfWeek) + 6) Mod 7
            Return day * 24 + value.Hour
        End Function

        ''' <summary>Reads a date in the current culture, else in the invariant form (ISO 8601 included).</summary>
        Public Function ParseDate(text As String) As DateTime
            Dim result As DateTime
            If DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, result) Then Return result
            Return DateTime.Parse(text, CultureInfo.InvariantCulture)
        End Function

        Public Function ToInvariantString(value As Integer) As String
            Return value.ToString(CultureInfo.InvariantCulture)
        End Function

    End Module

    ''' <summary>The configuration that Debug.InitDebug builds and every library's SetDebugMode is handed.</summary>
    Public Class DebugSharedConfig
        Public Property LogFile As String
        Public Property Verbose As Boolean
    End Class

    Public Module CommonShared
        ''' <summary>The libraries write their debug lines with the given configuration.</summary>
        Public Sub SetDebugMode(config As DebugSharedConfig)
            Debug.SharedConfig = config
        End Sub
    End Module

    Public Enum DebugMode
        Verbose
        Warning
    End Enum

    ''' <summary>Lines into a log file under the local application data folder.</summary>
    Public Module Debug

        Private _SharedConfig As New DebugSharedConfig

        Public Property SharedConfig As DebugSharedConfig
            Get
                Return _SharedConfig
            End Get
            Friend Set(value As DebugSharedConfig)
                _SharedConfig = value
            End Set
        End Property

        Public Sub InitDebug(commandLine As List(Of String))
            Dim name = IO.Path.GetFileNameWithoutExtension(If(commandLine?.FirstOrDefault(), "GaldeLio"))
            Dim folder = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "GaldeLio", "Logs")
            Directory.CreateDirectory(folder)
            SharedConfig.LogFile = IO.Path.Combine(folder, name & ".log")
            SharedConfig.Verbose = commandLine IsNot Nothing AndAlso commandLine.Any(Function(a) a.Equals("/debug", StringComparison.OrdinalIgnoreCase))
            Append("Started: " & String.Join(" ", If(commandLine, New List(Of String))))
        End Sub

        Public Sub Append(text As String)
            If String.IsNullOrEmpty(SharedConfig.LogFile) Then Return
            SyncLock SharedConfig
                File.AppendAllText(SharedConfig.LogFile, $"{DateTime.Now:yyyy-MM-dd HH:mm:ss.fff} {text}{Environment.NewLine}")
            End SyncLock
        End Sub

        Public Sub EnterMethod(<CallerMemberName> Optional caller As String = "")
            Append("Enter " & caller)
        End Sub

        Public Sub EnterMethod2(<CallerMemberName> Optional caller As String = "")
            If SharedConfig.Verbose Then Append("Enter " & caller)
        End Sub

        Public Sub ExitMethod(Optional message As String = "", <CallerMemberName> Optional caller As String = "")
            Append($"Exit {caller} {message}")
        End Sub

        Public Sub ExitMethod(mode As DebugMode, message As String, <CallerMemberName> Optional caller As String = "")
            Append($"Exit {caller} [{mode}] {message}")
        End Sub

        Public Sub ExitMethod2(mode As DebugMode, message As String, <CallerMemberName> Optional caller As String = "")
            If SharedConfig.Verbose OrElse mode <> DebugMode.Verbose Then Append($"Exit {caller} [{mode}] {message}")
        End Sub

        Public Sub ReportError(action As String, ex As Exception, silent As Boolean)
            ReportError(action, ex?.Message, silent)
            If ex IsNot Nothing Then Append(ex.ToString())
        End Sub

        Public Sub ReportError(action As String, message As String, silent As Boolean)
            Dim text = $"There was a problem {action}" & If(String.IsNullOrEmpty(message), ".", ": " & message)
            Append("ERROR " & text)
            If Not silent Then MessageBox.Show(text, GetApplicationTitle(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Sub

    End Module

    Public Module EnumFunctions
        ''' <summary>The value's Description attribute text, else its name.</summary>
        <Extension>
        Public Function EnumDescription(value As [Enum]) As String
            Dim field = value.GetType().GetField(value.ToString())
            Dim attribute = field?.GetCustomAttributes(GetType(DescriptionAttribute), False).OfType(Of DescriptionAttribute)().FirstOrDefault()
            Return If(attribute?.Description, value.ToString())
        End Function
    End Module

    Public Module AzureMethods
        ''' <summary>Cloud storage is not connected in this stand-in: nothing is contacted.</summary>
        Public Class AzureStorage
            Public Shared ReadOnly Property IsConnected As Boolean
                Get
                    Return False
                End Get
            End Property
        End Class
    End Module

    Public Class MethodResult(Of T)
        Public Property Result As T
        Public Property Message As String = ""
        Public Property Exception As Exception
        Public Function FailOrExceptionMessage() As String
            Return If(Exception?.Message, Message)
        End Function
        Public Overrides Function ToString() As String
            Return If(FailOrExceptionMessage() > "", FailOrExceptionMessage(), $"{Result}")
        End Function
    End Class

    Public Class SuccessResult
        Public Property Success As Boolean
        Public Property Message As String = ""
    End Class

    Public Class SqlConnectionSettings
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
        Public Property ConnectionString As String
    End Class

    Public Module DatabaseMethods

        ''' <summary>Runs the command, trying again after delayMs up to retries times.</summary>
        Public Function ExecuteReaderRetry(command As SqlCommand, retries As Integer, delayMs As Integer) As SqlDataReader
            For attempt = 1 To retries
                Try
                    Return command.ExecuteReader()
                Catch ex As SqlException When attempt < retries
                    Threading.Thread.Sleep(delayMs)
                End Try
            Next
            Return Nothing
        End Function

        ''' <summary>The column's value as T; the default when the column is missing or null.</summary>
        Public Function SafeItem(Of T)(reader As SqlDataReader, column As String, defaultValue As T) As T
            Dim ordinal As Integer
            Try
                ordinal = reader.GetOrdinal(column)
            Catch ex As IndexOutOfRangeException
                Return defaultValue
            End Try
            If reader.IsDBNull(ordinal) Then Return defaultValue
            Dim value = reader.GetValue(ordinal)
            Dim target = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
            If target.IsEnum Then Return CType([Enum].ToObject(target, value), T)
            Return CType(Convert.ChangeType(value, target, CultureInfo.InvariantCulture), T)
        End Function

        ''' <summary>The connection string without its catalog, ending in ";" so that one can be appended.</summary>
        Public Function SanitiseConnectionString(connectionString As String) As String
            Dim builder As New SqlConnectionStringBuilder(If(connectionString, ""))
            builder.Remove("Initial Catalog")
            Dim text = builder.ConnectionString
            Return If(text = "" OrElse text.EndsWith(";"), text, text & ";")
        End Function

    End Module

    Public Module Databases
        Public Function CheckDatabaseExists(connectionString As String, databaseName As String, silent As Boolean) As Boolean
            Try
                Using connection As New SqlConnection(SanitiseConnectionString(connectionString))
                    connection.Open()
                    Using command As New SqlCommand("SELECT COUNT(*) FROM sys.databases WHERE name=@name;", connection)
                        command.Parameters.AddWithValue("name", databaseName)
                        Return CInt(command.ExecuteScalar()) > 0
                    End Using
                End Using
            Catch ex As Exception
                ReportError($"checking that the database '{databaseName}' exists", ex, silent)
                Return False
            End Try
        End Function
    End Module

    ''' <summary>Telemetry stand-in: records what it is given in the debug log and contacts nothing.</summary>
    Public Class Metrics

        Public Class InitMetricsParams
            Public Sub New(appSecret As String, connectionString As String)
                Me.AppSecret = appSecret
                Me.ConnectionString = connectionString
            End Sub
            Public ReadOnly Property AppSecret As String
            Public ReadOnly Property ConnectionString As String
        End Class

        Public Class WindowWatcher
            Private ReadOnly _Window As Window
            Public Sub New(window As Window)
                _Window = window
                Append($"Metrics: window {window.GetType().Name} opened")
            End Sub
            Public Sub UserClickedOk()
                Append($"Metrics: window {_Window.GetType().Name} OK")
            End Sub
            Public Sub UserClickedCancel()
                Append($"Metrics: window {_Window.GetType().Name} Cancel")
            End Sub
        End Class

        Private _ApplicationName As String

        Public Sub New(application As Application, enabled As Boolean)
            Append($"Metrics: created for {application.GetType().FullName}")
        End Sub

        Public Sub InitializeApplication(params As InitMetricsParams, applicationName As String)
            _ApplicationName = applicationName
            Append($"Metrics: {applicationName} initialised")
        End Sub

        Public Sub ApplicationStartupFinished()
            Append($"Metrics: {_ApplicationName} startup finished")
        End Sub

        Public Shared Sub SetAppCenterUserId(userId As String)
            Append("Metrics: user " & userId)
        End Sub

        Public Sub TrackEvent(name As String, properties As IDictionary(Of String, String), values As IDictionary(Of String, Double))
            Append($"Metrics: event {name} {Describe(properties)} {If(values Is Nothing, "", String.Join(", ", values.Select(Function(p) $"{p.Key}={p.Value}")))}")
        End Sub

        Public Sub TrackMetric(name As String, value As Double, properties As IDictionary(Of String, String))
            Append($"Metrics: metric {name}={value} {Describe(properties)}")
        End Sub

        Public Shared Sub Flush(waitForCompletion As Boolean)
            Append("Metrics: flushed")
        End Sub

        Public Shared Function GetPropertiesFromPairsArray(ParamArray pairs As Object()) As Dictionary(Of String, String)
            Dim result As New Dictionary(Of String, String)
            For i = 0 To pairs.Length - 2 Step 2
                result($"{pairs(i)}") = $"{pairs(i + 1)}"
            Next
            Return result
        End Function

        Private Shared Function Describe(properties As IDictionary(Of String, String)) As String
            Return If(properties Is Nothing, "", String.Join(", ", properties.Select(Function(p) $"{p.Key}={p.Value}")))
        End Function

    End Class

    Public Class Notifier
        Implements INotifyPropertyChanged
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Protected Sub SetValue(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional name As String = "")
            field = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
        End Sub
    End Class

    Public Class ProgressItem
        Inherits Notifier
        Public Enum SuccessEnum
            None
            Success
            Failed
        End Enum
        Private _Caption As String
        Private _Progress As Double
        Private _Success As SuccessEnum
        Public Property Caption As String
            Get
                Return _Caption
            End Get
            Set(value As String)
                SetValue(_Caption, value)
            End Set
        End Property
        Public Property Progress As Double
            Get
                Return _Progress
            End Get
            Set(value As Double)
                SetValue(_Progress, value)
            End Set
        End Property
        Public Property Success As SuccessEnum
            Get
                Return _Success
            End Get
            Set(value As SuccessEnum)
                SetValue(_Success, value)
            End Set
        End Property
    End Class

    ''' <summary>The actions of a long job; the current action is the last one added.</summary>
    Public Class ProgressClass
        Inherits Notifier
        Private _MultiLine As Boolean
        Private _MultiLineCaption As String
        Private _ShowSuccess As Boolean
        Public ReadOnly Property Actions As New ObservableCollection(Of ProgressItem)
        Public Property MultiLine As Boolean
            Get
                Return _MultiLine
            End Get
            Set(value As Boolean)
                SetValue(_MultiLine, value)
            End Set
        End Property
        Public Property MultiLineCaption As String
            Get
                Return _MultiLineCaption
            End Get
            Set(value As String)
                SetValue(_MultiLineCaption, value)
            End Set
        End Property
        Public Property ShowSuccess As Boolean
            Get
                Return _ShowSuccess
            End Get
            Set(value As Boolean)
                SetValue(_ShowSuccess, value)
            End Set
        End Property
        Public Sub AddAction(caption As String)
            Actions.Add(New ProgressItem With {.Caption = caption})
            Append("Progress: " & caption)
        End Sub
        Private ReadOnly Property CurrentAction As ProgressItem
            Get
                If Actions.Count = 0 Then Actions.Add(New ProgressItem)
                Return Actions(Actions.Count - 1)
            End Get
        End Property
        Public WriteOnly Property CurrentActionCaption As String
            Set(value As String)
                CurrentAction.Caption = value
            End Set
        End Property
        Public WriteOnly Property CurrentActionProgress As Double
            Set(value As Double)
                CurrentAction.Progress = value
            End Set
        End Property
        Public WriteOnly Property CurrentActionSuccess As ProgressItem.SuccessEnum
            Set(value As ProgressItem.SuccessEnum)
                CurrentAction.Success = value
            End Set
        End Property
    End Class

End Namespace
