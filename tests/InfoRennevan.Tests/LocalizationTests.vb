Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit
Imports Info_Rennevan_ServiceConfig.Localization

''' <summary>
''' LocalizationManager is a shared instance, so each test switches the language back to "en" in
''' Finally to keep later tests on English.
''' </summary>
Public Class LocalizationTests

    ' Keys the tool receives at run time from the shared library rather than as literals.
    Private Shared ReadOnly RuntimeKeys As String() = {
        "FolderVolumeNotFound", "UnsetVolumeAndCalibrationFolder", "FolderLoggingInstructionNotFound",
        "UnsetLoggingInstructionFolder", "FolderDocumentsNotFound", "UnsetDocumentsFolder",
        "PleaseSelectPwdFile", "PwdFileNotFound", "MachineNameValidation1", "MachineNameValidation2",
        "ConnectingToSFTP", "ConnectedToSFTP", "OpeningRemoteFolder", "ConnectionSFTPReady",
        "DownloadMachineFiles", "Validations", "DownloadFilesReceived", "DownloadNoNewFiles"}

    ' Keys whose English text is the key itself.
    Private Shared ReadOnly EnglishTextIsKey As String() = {"Error", "Last", "Ready", "Refresh", "Success"}

    ''' <summary>
    ''' Each row holds a key, its expected English text and its expected French text; the "Ready"
    ''' row checks that French really differs even for a key whose English text is the key itself.
    ''' </summary>
    Private Shared ReadOnly StatusTexts As String(,) = {
        {"StatusChecking", "Checking...", "Vérification..."},
        {"StatusNotInstalled", "Not Installed", "Non installé"},
        {"StatusRunning", "Running", "En cours d'exécution"},
        {"StatusStopped", "Stopped", "Arrêté"},
        {"Ready", "Ready", "Prêt"}}

    ''' <summary>
    ''' Builds the key list from every .vb file under InfoRennevanServiceConfig/src plus
    ''' RuntimeKeys; Distinct drops the duplicates left by keys looked up in many places.
    ''' </summary>
    Private Shared Function LookedUpKeys() As List(Of String)
        Dim src = RepoFolder("InfoRennevanServiceConfig", "src")
        Dim keys As New List(Of String)(RuntimeKeys)
        For Each file In Directory.GetFiles(src, "*.vb", SearchOption.AllDirectories)
            ' Captures only a non-empty string literal given as the first argument, optional
            ' whitespace allowed; calls that pass a variable are not captured, which is why
            ' RuntimeKeys exists.
            For Each m As Match In Regex.Matches(IO.File.ReadAllText(file), "(?:GetLocalizedString|GetString)\(\s*""([^""]+)""")
                keys.Add(m.Groups(1).Value)
            Next
        Next
        Return keys.Distinct().ToList()
    End Function

    <Fact>
    Public Sub SetLanguageSwitchesTextsAndFallsBackToEnglish()
        Dim manager = LocalizationManager.Instance
        Try
            manager.SetLanguage("en")
            Assert.Equal("Running", manager.GetString("StatusRunning"))
            manager.SetLanguage("fr")
            Assert.Equal("fr", manager.GetCurrentLanguage())
            Assert.Equal("En cours d'exécution", manager.GetString("StatusRunning"))
            ' An unknown code falls back to English, and the current language then reports "en" as
            ' well.
            manager.SetLanguage("xx-invalid")
            Assert.Equal("en", manager.GetCurrentLanguage())
            Assert.Equal("Running", manager.GetString("StatusRunning"))
        Finally
            manager.SetLanguage("en")
        End Try
    End Sub

    <Fact>
    Public Sub EveryLookedUpKeyHasEnglishAndFrenchText()
        Dim manager = LocalizationManager.Instance
        Dim keys = LookedUpKeys()
        ' The lower bound guards the scan itself: if RepoFolder or the pattern found nothing, the
        ' missing-key check below would pass with no keys at all.
        Assert.True(keys.Count > 100, $"only {keys.Count} keys found")
        Try
            For Each language In {"en", "fr"}
                manager.SetLanguage(language)
                ' A key with no text comes back as itself.
                Assert.Equal("NoSuchTextKey", manager.GetString("NoSuchTextKey"))
                ' A key counts as missing when GetString returns it unchanged; keys listed in
                ' EnglishTextIsKey are excused only in English, so "Ready" passes in "en" but
                ' would fail in "fr".
                Dim missing = keys.Where(Function(k) manager.GetString(k) = k AndAlso
                                             Not (language = "en" AndAlso EnglishTextIsKey.Contains(k))).ToList()
                Assert.True(missing.Count = 0, $"{language} misses: {String.Join(", ", missing)}")
            Next
            ' GetLength(0) is the number of rows, five here, and the language is switched for each
            ' lookup.
            For i = 0 To StatusTexts.GetLength(0) - 1
                manager.SetLanguage("en")
                Dim english = manager.GetString(StatusTexts(i, 0))
                manager.SetLanguage("fr")
                Dim french = manager.GetString(StatusTexts(i, 0))
                Assert.Equal(StatusTexts(i, 1), english)
                Assert.Equal(StatusTexts(i, 2), french)
                Assert.NotEqual(english, french)
            Next
        Finally
            manager.SetLanguage("en")
        End Try
    End Sub
End Class
