Imports System.IO
Imports System.Xml
Imports Info_Rennevan_1.Helpers.Configuration
Imports Info_Rennevan_ServiceConfig.Service
Imports Xunit

''' <summary>
''' Save configuration: the five fields are validated, then the service settings are written.
''' </summary>
Public Class ConfigurationTests

    Private Shared Function Validate(ParamArray entries As String()) As (IsValid As Boolean, Issues As List(Of String))
        ' Entries go in this order: volume folder, logging instruction folder, documents folder,
        ' PWD file, machine name. The expected issue keys in the tests below follow the same
        ' order. Issues collect in a fresh list, which is returned with the verdict.
        Dim issues As New List(Of String)
        Dim isValid = ConfigurationValidation.CompleteConfigurationValidation(entries.ToList(), issues)
        Return (isValid, issues)
    End Function

    <Fact>
    Public Sub CompleteConfiguration_WithRealFoldersAndPwdFile_IsValid()
        Dim root = NewFolder()
        ' Each folder is a separate fresh folder, and the PWD file sits in the first one. Its
        ' first line is "storage-host.example", the host the validation accepts.
        Dim result = Validate(root, NewFolder(), NewFolder(), WritePwdFile(root, host:="storage-host.example"), "Machine01")

        Assert.True(result.IsValid)
        Assert.Empty(result.Issues)
    End Sub

    <Fact>
    Public Sub CompleteConfiguration_ReportsEveryUnsetOrMissingEntry()
        ' This path is never created, so each folder check and the PWD file check report it as not
        ' found. "Machine01" adds no issue, which leaves four.
        Dim missing = Path.Combine(NewFolder(), "missing")

        ' A lone space counts as unset just like an empty entry. "###" fails the machine name rule
        ' with MachineNameValidation1.
        Dim unset = Validate("", " ", "", "", "###")
        Dim notFound = Validate(missing, missing, missing, Path.Combine(missing, "client.pwd"), "Machine01")

        Assert.False(unset.IsValid)
        ' There is one issue per failing entry, in entry order.
        Assert.Equal({"UnsetVolumeAndCalibrationFolder", "UnsetLoggingInstructionFolder", "UnsetDocumentsFolder", "PleaseSelectPwdFile", "MachineNameValidation1"}, unset.Issues)
        Assert.False(notFound.IsValid)
        Assert.Equal({"FolderVolumeNotFound", "FolderLoggingInstructionNotFound", "FolderDocumentsNotFound", "PwdFileNotFound"}, notFound.Issues)
    End Sub

    <Fact>
    Public Sub CompleteConfiguration_PwdFileContentAndMachineNameRules()
        Dim root = NewFolder()
        ' A PWD file whose first line names another host is rejected. The issue is a literal
        ' message, not a translation key.
        Dim wrongHost = WritePwdFile(NewFolder(), host:="localhost")
        Dim goodPwd = WritePwdFile(root, host:="storage-host.example")

        Dim badPwd = Validate(root, root, root, wrongHost, "Machine01")
        ' "Lab 1" adds MachineNameValidation2 yet stays valid, so that key is a notice and not a
        ' failure. The next call shows it does not hide the unset folder.
        Dim cleanedName = Validate(root, root, root, goodPwd, "Lab 1")
        Dim cleanedNameAndMissingFolder = Validate("", root, root, goodPwd, "Lab 1")

        Assert.False(badPwd.IsValid)
        Assert.Equal({"Line 1 must be 'storage-host.example'."}, badPwd.Issues)
        Assert.True(cleanedName.IsValid)
        Assert.Equal({"MachineNameValidation2"}, cleanedName.Issues)
        Assert.False(cleanedNameAndMissingFolder.IsValid)
    End Sub

    ''' <summary>
    ''' The tool writes its keys into the shipped service configuration.
    ''' </summary>
    <Fact>
    Public Sub UpdateOrAddSetting_AddsANewKey_AndChangesAnExistingOne()
        Dim doc As New XmlDocument()
        ' The service's App.config from the repository is loaded into memory, so the test runs
        ' against the appSettings it ships with.
        doc.Load(RepoFolder("InfoRennevanService", "src", "App.config"))
        Dim appSettings = doc.SelectSingleNode("//appSettings")
        ' Nothing stands in for the window this manager holds; only the XML method is called here.
        Dim manager As New ServiceManager(Nothing)

        manager.UpdateOrAddSetting(doc, appSettings, "SelectedPath", "/data/first")
        manager.UpdateOrAddSetting(doc, appSettings, "MachineName", "Machine01")
        ' The second write to SelectedPath must change the existing add element rather than append
        ' a duplicate. That is why SelectedPath stays first in the result.
        manager.UpdateOrAddSetting(doc, appSettings, "SelectedPath", "/data/second")

        ' This reads every add element in appSettings. The two-entry expectation therefore also
        ' requires the shipped file to hold no other add entries.
        Dim entries = appSettings.SelectNodes("add").Cast(Of XmlNode)().Select(Function(n) $"{n.Attributes("key").Value}={n.Attributes("value").Value}")
        Assert.Equal({"SelectedPath=/data/second", "MachineName=Machine01"}, entries)
    End Sub

    ''' <summary>
    ''' An interrupted save can leave the shared settings file empty or holding a JSON null.
    ''' </summary>
    <Fact>
    Public Sub SharedSettingsLoad_OfAnEmptyOrNullFile_GivesDefaults()
        ' This is the real shared file under CommonApplicationData, used by both programs. Its
        ' content is kept here and restored in Finally, or the file is deleted if it did not
        ' exist.
        Dim configPath = Info_Rennevan_1.SharedSettings.GetConfigurationPath()
        Dim stored = If(File.Exists(configPath), File.ReadAllText(configPath), Nothing)
        Try
            For Each content In {"", "null"}
                File.WriteAllText(configPath, content)

                Assert.Equal("Auto", Info_Rennevan_1.SharedSettings.Load().ServiceMode)
                ' Both programs' SharedSettings are checked. A ServiceMode of "Auto" shows a
                ' default instance came back.
                Assert.Equal("Auto", Info_Rennevan_ServiceConfig.SharedSettings.Load().ServiceMode)
            Next
        Finally
            If stored Is Nothing Then File.Delete(configPath) Else File.WriteAllText(configPath, stored)
        End Try
    End Sub
End Class
