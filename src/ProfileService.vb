''' <summary>
''' Saved copy profiles, one JSON file each, in a Profiles folder beside the settings file.
''' </summary>
Public NotInheritable Class ProfileService
    ''' <summary>
    ''' Sits inside the settings folder and is created on disk only by Save, so GetProfileNames has
    ''' to cope with it missing.
    ''' </summary>
    Private Shared ReadOnly ProfilesDirectory As String = Path.Combine(AppSettingsService.SettingsDirectory, "Profiles")

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the name trimmed, or throws ArgumentException with a message for the user.
    ''' </summary>
    Public Shared Function ValidateName(name As String) As String
        ' A null name counts as empty, so every bad input ends in an ArgumentException. The limits
        ' apply after trimming, so "  Raid  " passes and comes back as "Raid".
        Dim trimmedName As String = If(name, String.Empty).Trim()
        If trimmedName = String.Empty Then Throw New ArgumentException("Enter a name for the profile.")
        If trimmedName.Length > 64 Then Throw New ArgumentException("A profile name can be at most 64 characters long.")
        ' GetProfilePath uses the result as a file name, so this rejects the characters the
        ' platform forbids there, including the directory separator; this keeps each profile
        ' inside the Profiles folder.
        If trimmedName.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Throw New ArgumentException("A profile name cannot contain a character that a file name cannot hold.")
        Return trimmedName
    End Function

    ''' <summary>
    ''' Names come from the file names, not from the Name stored inside each file. When the folder
    ''' does not exist, the list is empty.
    ''' </summary>
    Public Shared Function GetProfileNames() As List(Of String)
        Dim names As New List(Of String)
        If Directory.Exists(ProfilesDirectory) Then
            For Each filePath As String In Directory.GetFiles(ProfilesDirectory, "*.json")
                names.Add(Path.GetFileNameWithoutExtension(filePath))
            Next
        End If
        names.Sort(StringComparer.OrdinalIgnoreCase)
        Return names
    End Function

    Public Shared Function Load(name As String) As MoverProfile
        Dim profile = JsonSerializer.Deserialize(Of MoverProfile)(File.ReadAllText(GetProfilePath(name)), AppSettingsService.JsonOptions)
        ' A file that holds only JSON null deserializes to Nothing.
        If profile Is Nothing Then Throw New InvalidDataException($"The profile '{name}' is empty.")
        ' Gives callers a list they can loop over even when the file has no destinations.
        If profile.Destinations Is Nothing Then profile.Destinations = New List(Of ProfileDestination)
        Return profile
    End Function

    Public Shared Sub Save(profile As MoverProfile)
        ' The name is checked before the folder is created, so an invalid name leaves nothing
        ' behind. A file that already has this name is replaced.
        Dim filePath As String = GetProfilePath(profile.Name)
        Directory.CreateDirectory(ProfilesDirectory)
        File.WriteAllText(filePath, JsonSerializer.Serialize(profile, AppSettingsService.JsonOptions))
    End Sub

    ''' <summary>
    ''' Refuses a new name that another profile already has.
    ''' </summary>
    Public Shared Sub Rename(oldName As String, newName As String)
        Dim profile As MoverProfile = Load(oldName)
        profile.Name = ValidateName(newName)
        ' A rename to the same name after trimming does nothing.
        If profile.Name = ValidateName(oldName) Then Return
        If File.Exists(GetProfilePath(profile.Name)) Then Throw New ArgumentException($"A profile named '{profile.Name}' already exists.")
        ' The new file is written before the old one is removed, so a failed write leaves the
        ' profile under its old name.
        Save(profile)
        Delete(oldName)
    End Sub

    Public Shared Sub Delete(name As String)
        File.Delete(GetProfilePath(name))
    End Sub

    Private Shared Function GetProfilePath(name As String) As String
        Return Path.Combine(ProfilesDirectory, ValidateName(name) & ".json")
    End Function
End Class
