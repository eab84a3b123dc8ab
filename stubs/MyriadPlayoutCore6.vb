' Stand-in for the GaldeLio.MyriadPlayoutCore6 library, which can't be had here: the playout
' settings file and the macro commands, which are the public methods of the station database's
' scripting objects.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Namespace GaldeLio.MyriadPlayoutCore6

    Public Module PlayoutCoreShared
        Public Sub SetDebugMode(config As DebugSharedConfig)
            CommonShared.SetDebugMode(config)
        End Sub
    End Module

    ''' <summary>The profile's playout settings: PlayoutSettings.json in the profile's folder.</summary>
    Public Class PlayoutSettingsCore
        Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
            Me.SoftwareType = softwareType
        End Sub
        Public ReadOnly Property SoftwareType As LocationInfo.SoftwareTypeEnum
        Public Property Values As New Dictionary(Of String, String)

        Public Function LoadProfile(profileName As String) As Boolean
            Dim file = IO.Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName), "PlayoutSettings.json")
            If Not IO.File.Exists(file) Then Return False
            Try
                JsonConvert.PopulateObject(IO.File.ReadAllText(file), Me)
                Return True
            Catch ex As Exception
                ReportError($"reading the playout settings '{file}'", ex, True)
                Return False
            End Try
        End Function
    End Class

    Public Module ScriptingHelper
        Friend ReadOnly ScriptObjectTypes As Type() = {GetType(MyriadDatabase), GetType(MyriadMedia), GetType(MyriadLog)}

        Public Sub CacheScriptObjectTypes(fileName As String)
            IO.File.WriteAllLines(fileName, ScriptObjectTypes.Select(Function(t) t.FullName))
        End Sub
    End Module

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Commands

    Public Class ProcessorBase

        Private Shared Function Commands() As IEnumerable(Of Reflection.MethodInfo)
            Return ScriptObjectTypes.SelectMany(Function(t) t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Instance Or
                Reflection.BindingFlags.DeclaredOnly).Where(Function(m) Not m.IsSpecialName))
        End Function

        Private Shared Function Signature(method As Reflection.MethodInfo) As String
            Return $"{method.DeclaringType.Name}.{method.Name}({String.Join(", ", method.GetParameters().Select(Function(p) $"{p.Name} As {p.ParameterType.Name}"))})"
        End Function

        Public Shared Function GetAvailableCommandsText() As String
            Return String.Join(Environment.NewLine, Commands().Select(AddressOf Signature))
        End Function

        Public Shared Function GetAvailableCommandsHtml() As String
            Dim rows = Commands().Select(Function(m) $"<tr><td>{Net.WebUtility.HtmlEncode(m.DeclaringType.Name)}</td><td>{Net.WebUtility.HtmlEncode(Signature(m))}</td></tr>")
            Return $"<html><body><table><tr><th>Object</th><th>Command</th></tr>{String.Join("", rows)}</table></body></html>"
        End Function

    End Class

End Namespace
