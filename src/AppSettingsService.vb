' Saves an AppSettings object as indented JSON in a fixed per-user local application data folder
' and reads it back. Save creates the folder before writing. Load returns a fresh AppSettings when
' the file is missing, holds a JSON null or invalid JSON, or cannot be read because of I/O or
' access errors.
Imports System.ComponentModel
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization

Public NotInheritable Class AppSettingsService

    Friend Shared ReadOnly SettingsDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Velbedor Technologies", "Velbedor WoW Mover")
    Private Shared ReadOnly SettingsFilePath As String = Path.Combine(SettingsDirectory, "settings.json")
    ''' <summary>
    ''' Case-insensitive matching lets the file's property names load whatever their letter case.
    ''' </summary>
    Friend Shared ReadOnly JsonOptions As New JsonSerializerOptions() With {.WriteIndented = True, .PropertyNameCaseInsensitive = True}

    Private Sub New()
    End Sub

    Public Shared Sub Save(settings As AppSettings)
        If settings Is Nothing Then Throw New ArgumentNullException(NameOf(settings))
        ' CreateDirectory does nothing when the folder already exists, so a first save needs no
        ' separate check.
        Directory.CreateDirectory(SettingsDirectory)
        Dim json As String = JsonSerializer.Serialize(settings, JsonOptions)
        File.WriteAllText(SettingsFilePath, json)
    End Sub

    Public Shared Function Load() As AppSettings
        If Not File.Exists(SettingsFilePath) Then
            Return New AppSettings
        End If

        Try
            Dim json = File.ReadAllText(SettingsFilePath)
            Dim settings = JsonSerializer.Deserialize(Of AppSettings)(json, JsonOptions)
            If settings Is Nothing Then Return New AppSettings
            ' A JSON null for Destinations sets it to Nothing, so an empty list replaces it and
            ' callers can enumerate without a null check.
            If settings.Destinations Is Nothing Then settings.Destinations = New List(Of DestinationSettings)
            Return settings
        Catch ex As JsonException
            Return New AppSettings
        Catch ex As IOException
            Return New AppSettings
        Catch ex As UnauthorizedAccessException
            Return New AppSettings
        End Try
    End Function
End Class
