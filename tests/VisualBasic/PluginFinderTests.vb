Imports System.IO
Imports System.Reflection
Imports System.Reflection.Emit
Imports System.Threading
Imports Alsario.NamaAlert.Engine
Imports Alsario.NamaAlert.Extension
Imports Alsario.NamaAlert.Model

''' <summary>
''' Each test gets its own temporary folder, so the finder scans only what that test wrote there;
''' Dispose deletes it and ignores an IOException from a file still held open.
''' </summary>
Public Class PluginFinderTests
    Implements IDisposable

    Private ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "PluginFinderTests-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Directory.Delete(Folder, True)
        Catch ex As IOException
        End Try
    End Sub

    ''' <summary>
    ''' Writes a library holding its own IPlugin interface (the finder matches the name only, so no
    ''' WPF type gets loaded) and three classes that implement it: one marked, one unmarked, one
    ''' abstract and marked.
    ''' </summary>
    Private Function WritePluginLibrary(ByVal guid As Guid) As String
        Dim name As New AssemblyName("EmittedPlugin" & guid.ToString("N"))
        ' Save access with Folder as the directory makes asm.Save write the library into the test
        ' folder, where the finder looks.
        Dim asm = AppDomain.CurrentDomain.DefineDynamicAssembly(name, AssemblyBuilderAccess.Save, Folder)
        Dim fileName = name.Name & ".dll"
        Dim md = asm.DefineDynamicModule(name.Name, fileName)
        Dim iface = md.DefineType("Emitted.IPlugin", TypeAttributes.Public Or TypeAttributes.Interface Or TypeAttributes.Abstract).CreateType()
        ' The attribute carries the Guid as text; the finder's entry gives it back as the Guid
        ' that the discovery test compares.
        Dim marker As New CustomAttributeBuilder(GetType(PluginAttribute).GetConstructor({GetType(String)}), {guid.ToString()})
        ' Each tuple is the class name, its type attributes and whether the class gets the marker.
        For Each spec In {("Marked", TypeAttributes.Public, True), ("Unmarked", TypeAttributes.Public, False), ("AbstractMarked", TypeAttributes.Public Or TypeAttributes.Abstract, True)}
            Dim tb = md.DefineType("Emitted." & spec.Item1, spec.Item2 Or TypeAttributes.Class, GetType(Object), {iface})
            If spec.Item3 Then tb.SetCustomAttribute(marker)
            tb.DefineDefaultConstructor(MethodAttributes.Public)
            ' The type is completed before the library is saved, so it is written into the file.
            tb.CreateType()
        Next
        asm.Save(fileName)
        Return Path.Combine(Folder, fileName)
    End Function

    ''' <summary>The plug-in discovery job: the search runs on its own thread and reports the marked class.</summary>
    <Fact>
    Public Sub FindPluginsAsyncRaisesPluginsFoundWithTheMarkedClass()
        ' A new Guid per run gives the emitted assembly a name of its own and the marker a value
        ' that only this library holds.
        Dim guid As Guid = Guid.NewGuid()
        Dim library = WritePluginLibrary(guid)
        Dim finder As New PluginFinder()
        Dim found As PluginsFoundEventArgs = Nothing
        ' The handler runs on the finder's thread; found is set before raised, and it is read only
        ' after Wait returns.
        Using raised As New ManualResetEventSlim()
            AddHandler finder.PluginsFound, Sub(sender, e)
                                                found = e
                                                raised.Set()
                                            End Sub
            finder.FindPluginsAsync(Folder)
            ' Bounded so that an event that is never raised fails the test instead of hanging it.
            Assert.True(raised.Wait(TimeSpan.FromSeconds(30)))
        End Using
        ' Exactly one entry: the unmarked class and the abstract marked class are not reported.
        Dim info = Assert.Single(found.Info)
        Assert.Equal(library, info.Path)
        Assert.Equal(guid, info.Guid)
    End Sub

    <Fact>
    Public Sub AFolderWithoutPluginsGivesNoEntriesAndNoMessage()
        Dim finder As New PluginFinder()
        Dim messages As New List(Of SystemMessageEventArgs)
        AddHandler finder.SendSystemMessage, Sub(sender, e) messages.Add(e)
        ' An empty folder and a folder that does not exist both give no entries and raise no
        ' message.
        Assert.Empty(finder.FindPlugins(Folder))
        Assert.Empty(finder.FindPlugins(Path.Combine(Folder, "absent")))
        Assert.Empty(messages)
    End Sub

    ''' <summary>
    ''' An assembly without a plug-in class adds nothing; a .dll that is no assembly is reported as
    ''' an error and skipped.
    ''' </summary>
    <Fact>
    Public Sub AnAssemblyThatIsNoPluginIsSkippedAndAFileThatIsNoAssemblyIsReported()
        ' A real assembly with no plug-in class: the DotNetZip library that the tests already
        ' reference.
        File.Copy(GetType(Ionic.Zlib.ZlibStream).Assembly.Location, Path.Combine(Folder, "DotNetZip.dll"))
        File.WriteAllText(Path.Combine(Folder, "NotAnAssembly.dll"), "not an assembly")
        Dim finder As New PluginFinder()
        Dim messages As New List(Of SystemMessageEventArgs)
        AddHandler finder.SendSystemMessage, Sub(sender, e) messages.Add(e)
        Assert.Empty(finder.FindPlugins(Folder))
        ' A single Error message: only the text file is reported, not the copied assembly.
        Assert.Equal(SystemMessageKind.Error, Assert.Single(messages).Kind)
    End Sub

End Class
