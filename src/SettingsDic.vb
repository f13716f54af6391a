''' <summary>
''' Holds string settings in a dictionary that is loaded from and saved to an XML file through
''' Pickler. By default the file sits under common application data, in a folder named after the
''' executing assembly. Reading an unknown key stores its default value, so the next Save writes
''' that default out.
''' </summary>
Public Class SettingsDic
    Public SettingsPath As String
    Public SettingsFile As String
    Public SettingsInternal As New Dictionary(Of String, String)

    Default Public Property Settings(Setting As String, Optional DefaultValue As String = Nothing) As String
        Get
            If SettingsInternal.ContainsKey(Setting) Then
                Return SettingsInternal(Setting)
            Else
                ' For example, reading Settings("Port", "80") when Port is unset stores "80" and
                ' returns it.
                SettingsInternal(Setting) = DefaultValue
                Return DefaultValue
            End If
        End Get
        Set(value As String)
            SettingsInternal(Setting) = value
        End Set
    End Property

    Public Sub New(Optional SettingsFileName As String = "Settings.xml", Optional SettingsPath_ As String = "", Optional SkipRead As Boolean = False)
        If SettingsPath_ = "" Then
            SettingsPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "Galdero Tech")
            SettingsPath = IO.Path.Combine(SettingsPath, Reflection.Assembly.GetExecutingAssembly.GetName.Name)
        Else
            SettingsPath = SettingsPath_
        End If
        SettingsFile = IO.Path.Combine(SettingsPath, SettingsFileName)
        If Not SkipRead Then
            Me.Read()
        End If
    End Sub

    Sub Read()
        If IO.File.Exists(SettingsFile) Then
            ' This replaces the whole dictionary, so any values not yet saved are lost.
            SettingsInternal = Pickler.XmlToDictionary(SettingsFile)
        End If
    End Sub

    Public Sub Save()
        ' The folder may not exist before the first save, so it is created here.
        If Not IO.Directory.Exists(SettingsPath) Then IO.Directory.CreateDirectory(SettingsPath)
        Pickler.DictionaryToXml(SettingsInternal, SettingsFile)
    End Sub
End Class
