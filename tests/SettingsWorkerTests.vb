Imports System.IO
Imports Xunit
Imports Zalrovan.Mos.Mos2016.Core
Imports RestoreMode = Zalrovan.Mos.Mos2016.Core.AbstractSettingsWorker.RestoreMode

''' <summary>
''' Each test runs inside SavedUserState, which puts back the 15.0 and 16.0 Word Options and
''' Security keys and the profile folder on dispose; the shared registry handles and profile files
''' depend on the assembly's disabled test parallelization.
''' </summary>
Public Class SettingsWorkerTests
    Private Shared ReadOnly BuildingBlocks As String = Profile("Document Building Blocks", "1041", "16")

    ''' <summary>The values a worker may touch, all set to 7 (which no worker writes) before it runs.</summary>
    Private Shared ReadOnly RegistryHandles As New Dictionary(Of String, AbstractRegistry(Of Integer)) From {
        {"AccessVBOM", WordRegistry(Of Integer).AccessVBOM}, {"DeveloperTools", WordRegistry(Of Integer).DeveloperTools},
        {"RevModeBalloons", WordRegistry(Of Integer).RevModeBalloons}, {"VBAWarnings", WordRegistry(Of Integer).VBAWarnings},
        {"AutosaveInterval", WordRegistry(Of Integer).AutosaveInterval}, {"KeepUnsavedChanges", WordRegistry(Of Integer).KeepUnsavedChanges}}

    ''' <summary>The profile files a worker may move away: the exam workers' templates and themes, the task workers' building blocks.</summary>
    Private Shared ReadOnly TemplateFiles As String() = {
        Profile("Templates", "Document Themes", "Theme Colors", "c.xml"), Profile("Templates", "Document Themes", "Theme Fonts", "f.xml"),
        Profile("QuickStyles", "q.dotx")}
    ''' <summary>
    ''' The user's building blocks, which task workers move away and must bring back; the built-in
    ''' file beside it must never move.
    ''' </summary>
    Private Shared ReadOnly BuildingBlockFile As String = Path.Combine(BuildingBlocks, "Building Blocks.dotx")
    Private Shared ReadOnly BuiltInBuildingBlocks As String = Path.Combine(BuildingBlocks, "Built-In Building Blocks.dotx")

    ''' <summary>
    ''' Finds the class by name in the Zalrovan.Mos.Word2016Ex namespace of the assembly holding
    ''' SettingsWorkerBase; an unknown name makes GetType return Nothing and CreateInstance throw.
    ''' </summary>
    Private Shared Function Worker(name As String) As AbstractSettingsWorker
        Return CType(Activator.CreateInstance(GetType(SettingsWorkerBase).Assembly.GetType("Zalrovan.Mos.Word2016Ex." & name)), AbstractSettingsWorker)
    End Function

    ''' <summary>
    ''' A new dictionary under the same keys, so snapshots and expected maps compare by key and
    ''' value with Assert.Equal.
    ''' </summary>
    Private Shared Function RegistryValues() As Dictionary(Of String, Integer)
        Return RegistryHandles.ToDictionary(Function(h) h.Key, Function(h) h.Value.GetRegistoryInfo().Value)
    End Function

    ''' <summary>Profile files and theme files in place, registry values all 7; returns the work document.</summary>
    Private Shared Function Prepare(Optional mode As TestMode = TestMode.Practice) As String
        For Each handle In RegistryHandles.Values
            handle.SetValueToRegistry(7)
        Next
        ' Each file gets the text "x", which WorkModeKeepsItsOwnBackup uses to recognise the
        ' user's building blocks.
        For Each file In TemplateFiles.Concat({BuildingBlockFile, BuiltInBuildingBlocks, Profile("Templates", "Normal.dotm")})
            Touch(file)
        Next
        Dim work = Docx("<w:p/>")
        StartTask(work, mode)
        Return work
    End Function

    ''' <summary>
    ''' Rows give the worker's class name, the Name=Value pairs it must write, which files it moves
    ''' ("templates" for TemplateFiles, "blocks" for BuildingBlockFile, "" for none) and a theme
    ''' file that must be gone after restore; for example SettingsWorker1_2_5 must set
    ''' AutosaveInterval and KeepUnsavedChanges to 0, leave the other four at 7 and move the
    ''' building blocks.
    ''' </summary>
    <Theory>
    <InlineData("SettingsWorker1", "AccessVBOM=1", "templates", "")>
    <InlineData("SettingsWorker2", "AccessVBOM=1 DeveloperTools=1 RevModeBalloons=2", "templates", "")>
    <InlineData("SettingsWorker3", "AccessVBOM=1 DeveloperTools=1 RevModeBalloons=2", "templates", "卒業論文.thmx")>
    <InlineData("SettingsWorker4", "AccessVBOM=1 RevModeBalloons=2", "templates", "")>
    <InlineData("SettingsWorker5", "AccessVBOM=1 DeveloperTools=1 RevModeBalloons=2", "templates", "イベント.thmx")>
    <InlineData("SettingsWorker1_2_2", "", "blocks", "")>
    <InlineData("SettingsWorker1_2_3", "", "blocks", "")>
    <InlineData("SettingsWorker1_2_4", "", "blocks", "")>
    <InlineData("SettingsWorker1_2_5", "AutosaveInterval=0 KeepUnsavedChanges=0", "blocks", "")>
    <InlineData("SettingsWorker1_4_3", "RevModeBalloons=2", "", "")>
    <InlineData("SettingsWorker1_4_5", "DeveloperTools=0", "", "")>
    <InlineData("SettingsWorker1_4_6", "VBAWarnings=2", "", "")>
    <InlineData("SettingsWorker2_3_5", "VBAWarnings=2", "", "")>
    <InlineData("SettingsWorker3_1_4", "", "blocks", "")>
    <InlineData("SettingsWorker3_1_5", "", "blocks", "")>
    <InlineData("SettingsWorker3_3_4", "AutosaveInterval=0 KeepUnsavedChanges=0", "", "")>
    <InlineData("SettingsWorker3_4_6", "VBAWarnings=3", "", "")>
    <InlineData("SettingsWorker4_3_2", "DeveloperTools=0", "", "")>
    <InlineData("SettingsWorker5_3_4", "VBAWarnings=2", "", "")>
    <InlineData("SettingsWorker5_4_3", "AutosaveInterval=10 KeepUnsavedChanges=1", "", "")>
    <InlineData("SettingsWorker5_5_3", "", "blocks", "")>
    <InlineData("SettingsWorker5_5_1", "", "blocks", "")>
    <InlineData("SettingsWorker5_5_2", "", "blocks", "")>
    <InlineData("SettingsWorker5_5_4", "", "blocks", "")>
    <InlineData("SettingsWorker5_5_5", "", "blocks", "")>
    Public Sub WorkerSetsTheTaskSettingsAndPutsTheUsersBack(name As String, sets As String, moves As String, theme As String)
        Using New SavedUserState()
            Dim work = Prepare()
            ' With an empty theme these are just the two folders, which are neither touched nor
            ' checked.
            Dim themes = {Path.Combine(Path.GetDirectoryName(work), theme), Profile("Templates", "Document Themes", theme)}
            If theme <> "" Then Array.ForEach(themes, Sub(f) Touch(f))
            Dim expected = RegistryValues()
            ' Overwrites entries from the row, so "AccessVBOM=1 RevModeBalloons=2" expects
            ' AccessVBOM 1, RevModeBalloons 2 and 7 for the other four; an empty string splits to
            ' nothing and expects every value unchanged.
            For Each setting In sets.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                expected(setting.Split("="c)(0)) = CInt(setting.Split("="c)(1))
            Next
            Dim moved = If(moves = "templates", TemplateFiles, If(moves = "blocks", {BuildingBlockFile}, {}))
            Dim before = RegistryValues()
            Dim settingsWorker = Worker(name)

            ' The user backup comes first so restore has the user's values; removal must then
            ' leave exactly the expected registry values, move the row's files away and keep the
            ' built-in building blocks.
            settingsWorker.BackupSettings(RestoreMode.User)
            settingsWorker.RemoveSettings()
            Assert.Equal(expected, RegistryValues())
            Assert.All(moved, Sub(f) Assert.False(File.Exists(f), f))
            Assert.True(File.Exists(BuiltInBuildingBlocks))

            settingsWorker.RestoreSettings(RestoreMode.User)
            settingsWorker.RemoveBackupSettings(RestoreMode.User)
            Assert.Equal(before, RegistryValues())
            Assert.All(moved, Sub(f) Assert.True(File.Exists(f), f))
            Assert.True(File.Exists(BuiltInBuildingBlocks))
            ' Theme copies made before the run must be gone in both places after restore; rows
            ' without a theme skip this.
            If theme <> "" Then Assert.All(themes, Sub(f) Assert.False(File.Exists(f), f))
        End Using
    End Sub

    ''' <summary>
    ''' User and Work backups are kept apart: DeveloperTools is 7 in the user backup, 0 after
    ''' removal, then 3 as the work state, and the building blocks go from "x" to "work"; restoring
    ''' Work must give 3 and "work", then restoring User 7 and "x".
    ''' </summary>
    <Fact>
    Public Sub WorkModeKeepsItsOwnBackup()
        Using New SavedUserState()
            Prepare()
            Dim registryWorker = Worker("SettingsWorker1_4_5")
            Dim blocksWorker = Worker("SettingsWorker1_2_2")
            blocksWorker.BackupSettings(RestoreMode.User)
            registryWorker.BackupSettings(RestoreMode.User)
            registryWorker.RemoveSettings()
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(3)
            Touch(BuildingBlockFile, "work")
            registryWorker.BackupSettings(RestoreMode.Work)
            blocksWorker.BackupSettings(RestoreMode.Work)

            registryWorker.RestoreSettings(RestoreMode.Work)
            blocksWorker.RestoreSettings(RestoreMode.Work)
            Assert.Equal(3, WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo().Value)
            Assert.Equal("work", File.ReadAllText(BuildingBlockFile))
            registryWorker.RestoreSettings(RestoreMode.User)
            blocksWorker.RestoreSettings(RestoreMode.User)
            Assert.Equal(7, WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo().Value)
            Assert.Equal("x", File.ReadAllText(BuildingBlockFile))
            For Each backup In {RestoreMode.User, RestoreMode.Work}
                blocksWorker.RemoveBackupSettings(backup)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' SettingsWorker1 moves the templates and SettingsWorker1_2_5 the building blocks; the second
    ''' backs up after the first has removed its settings, yet the building blocks must be gone
    ''' after both removals and back after both restores, run in backup order.
    ''' </summary>
    <Fact>
    Public Sub ExamAndTaskWorkersTogetherPutTheUsersBuildingBlocksBack()
        Using New SavedUserState()
            Prepare()
            Dim workers = {Worker("SettingsWorker1"), Worker("SettingsWorker1_2_5")}
            For Each settingsWorker In workers
                settingsWorker.BackupSettings(RestoreMode.User)
                settingsWorker.RemoveSettings()
            Next
            Assert.False(File.Exists(BuildingBlockFile))
            Array.ForEach(workers, Sub(w) w.RestoreSettings(RestoreMode.User))
            Array.ForEach(workers, Sub(w) w.RemoveBackupSettings(RestoreMode.User))
            Assert.True(File.Exists(BuildingBlockFile))
        End Using
    End Sub

    ''' <summary>
    ''' Each row pairs a worker that moves the building blocks in practice, per the rows above, with
    ''' another test mode; in these modes RemoveSettings must leave BuildingBlockFile in place.
    ''' </summary>
    <Theory>
    <InlineData("SettingsWorker1_2_3", TestMode.Test)>
    <InlineData("SettingsWorker1_2_5", TestMode.EvaluateTool)>
    <InlineData("SettingsWorker3_1_5", TestMode.Review)>
    <InlineData("SettingsWorker5_5_1", TestMode.M68)>
    Public Sub TestModeThatSkipsLeavesTheBuildingBlocks(name As String, mode As TestMode)
        Using New SavedUserState()
            Prepare(mode)
            Dim settingsWorker = Worker(name)
            settingsWorker.BackupSettings(RestoreMode.User)
            settingsWorker.RemoveSettings()
            Assert.True(File.Exists(BuildingBlockFile))
            settingsWorker.RestoreSettings(RestoreMode.User)
            settingsWorker.RemoveBackupSettings(RestoreMode.User)
        End Using
    End Sub

    ''' <summary>
    ''' With the backup removed first, RestoreSettings has nothing to put back: AccessVBOM keeps the
    ''' 1 that RemoveSettings wrote instead of returning to 7, and the call must not throw.
    ''' </summary>
    <Fact>
    Public Sub RestoreWithoutBackupLeavesTheRegistry()
        Using New SavedUserState()
            Prepare()
            Dim settingsWorker = Worker("SettingsWorker3")
            settingsWorker.BackupSettings(RestoreMode.User)
            settingsWorker.RemoveSettings()
            settingsWorker.RemoveBackupSettings(RestoreMode.User)
            settingsWorker.RestoreSettings(RestoreMode.User)
            Assert.Equal(1, WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo().Value)
        End Using
    End Sub

    ''' <summary>
    ''' The handle's property name becomes the registry value name, under Options for DeveloperTools
    ''' and Security for VBAWarnings, and the shared Has2013 flag picks the version key: True writes
    ''' under 15.0, False under 16.0.
    ''' </summary>
    <Fact>
    Public Sub RegistryHandlesNameTheValueByThePropertyAndTheVersionByHas2013()
        Using New SavedUserState()
            WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(5)
            WordRegistry(Of Integer).Has2013 = True
            Try
                WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(6)
            Finally
                ' Has2013 is shared, so Finally resets it to keep later tests on 16.0 even when
                ' the write throws.
                WordRegistry(Of Integer).Has2013 = False
            End Try
            Dim value = Function(key As String, name As String) Microsoft.Win32.Registry.CurrentUser.OpenSubKey("Software\Microsoft\Office\" & key).GetValue(name)
            Assert.Equal(5, value("16.0\Word\Options", "DeveloperTools"))
            Assert.Equal(6, value("15.0\Word\Security", "VBAWarnings"))
            Assert.Equal(5, WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo().Value)
        End Using
    End Sub
End Class
