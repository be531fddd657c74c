Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' Runs the built program as its users do: a separate process with arguments, in a temporary folder.
''' </summary>
Public Class MergeXMLTVTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit creates a new instance of the class for each test, so every test gets its own empty
    ''' temporary folder, and Dispose removes it again.
    ''' </summary>
    Private ReadOnly _dir As String = Directory.CreateTempSubdirectory("mergexmltv").FullName

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The delete is recursive, so the config, guide and source files written during the test
        ' go with the folder.
        Directory.Delete(_dir, True)
    End Sub

    Private Function Run(ParamArray args() As String) As String
        ' The working directory is the temporary folder, so the relative file names passed as
        ' arguments resolve there. Only standard output is captured, because the tests assert on
        ' what the program prints.
        Dim psi As New ProcessStartInfo("dotnet") With {.WorkingDirectory = _dir, .RedirectStandardOutput = True}
        ' The program's assembly is expected beside the test assembly. ArgumentList passes each
        ' argument as-is, so a name like b's.xml reaches the program intact.
        psi.ArgumentList.Add(Path.Combine(AppContext.BaseDirectory, "MergeXMLTV.dll"))
        For Each a In args
            psi.ArgumentList.Add(a)
        Next
        Using p = Process.Start(psi)
            ' Standard output is read to the end before waiting, so a full pipe buffer cannot
            ' leave both processes waiting on each other.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            Return output
        End Using
    End Function

    Private Sub Write(name As String, xml As String)
        File.WriteAllText(Path.Combine(_dir, name), xml)
    End Sub

    Private Function Load(name As String) As XmlDocument
        Dim doc As New XmlDocument()
        doc.Load(Path.Combine(_dir, name))
        Return doc
    End Function

    ''' <summary>
    ''' Builds a guide with one channel and one programme. The values are inserted without escaping,
    ''' so they must not contain markup characters, though an apostrophe is fine inside
    ''' double-quoted attributes.
    ''' </summary>
    Private Shared Function Source(id As String, name As String, title As String) As String
        Return "<tv><channel id=""" & id & """><display-name>" & name & "</display-name></channel>" &
               "<programme channel=""" & id & """ start=""20261215200000""><title>" & title & "</title></programme></tv>"
    End Function

    Private Shared Function Values(doc As XmlDocument, xpath As String) As String()
        ' Returns the Value of each matched node in document order, which is the text for the
        ' attribute and text() paths used here.
        Return doc.SelectNodes(xpath).Cast(Of XmlNode)().Select(Function(n) n.Value).ToArray()
    End Function

    <Fact>
    Public Sub FewerThanTwoArgumentsPrintUsageAndWriteNothing()
        ' A single argument is below the two-argument minimum.
        Dim output = Run("cfg.xml")
        Assert.Contains("Usage  : MergeXMLTV configfile destinationfile sourcefile1", output)
        ' Neither a config file nor a destination file may appear.
        Assert.Empty(Directory.GetFiles(_dir))
    End Sub

    <Fact>
    Public Sub FirstMergeCreatesConfigAndPutsChannelsBeforeProgrammes()
        ' Has a comment and two display names, so the test can check that the first name feeds
        ' replace-name and that the comment is not carried into the output.
        Write("a.xml", "<tv><!-- guide --><channel id=""bbc1""><display-name>BBC One</display-name><display-name>BBC1</display-name></channel>" &
                       "<programme channel=""bbc1"" start=""1""><title>News</title></programme></tv>")
        Write("b's.xml", Source("bbc1", "BBC 1 HD", "Film"))
        ' missing.xml is never written, and the expected config lists only a.xml and b's.xml, so
        ' absent sources are skipped without an entry.
        Run("cfg.xml", "tv.xml", "a.xml", "missing.xml", "b's.xml")

        Dim cfg = Load("cfg.xml")
        Dim first = CType(cfg.SelectSingleNode("/config/channel[@file='a.xml']"), XmlElement)
        Assert.Equal({"Copy", "BBC One", "BBC1", "BBC One", "bbc1", "bbc1"},
                     {"action", "display-name", "display-name2", "replace-name", "id", "replace-id"}.Select(Function(a) first.GetAttribute(a)))
        Assert.Equal({"a.xml", "b's.xml"}, Values(cfg, "/config/channel/@file"))
        ' The same id in a later file gets the suffix _2 so the two channels stay apart.
        Assert.Equal({"bbc1", "bbc1_2"}, Values(cfg, "/config/channel/@replace-id"))

        Dim tv = Load("tv.xml")
        ' Four element children and no comment node means channels come first, then programmes,
        ' and the source comment is dropped.
        Assert.Equal({"channel", "channel", "programme", "programme"},
                     tv.DocumentElement.ChildNodes.Cast(Of XmlNode)().Select(Function(n) n.Name))
        Assert.Equal({"bbc1", "bbc1_2"}, Values(tv, "/tv/channel/@id"))
        Assert.Equal({"bbc1", "bbc1_2"}, Values(tv, "/tv/programme/@channel"))
        Assert.Equal("Film", tv.SelectSingleNode("/tv/programme[@channel='bbc1_2']/title").InnerText)
    End Sub

    <Fact>
    Public Sub RerunAppliesEditedConfigAndAppendsNewChannels()
        Write("a.xml", "<tv><channel id=""keep""><display-name>Keep</display-name><display-name>K</display-name></channel>" &
                       "<channel id=""drop""><display-name>Drop</display-name></channel>" &
                       "<channel id=""join""><display-name>Join</display-name></channel>" &
                       "<channel id=""move""><display-name>Move</display-name></channel>" &
                       "<programme channel=""keep"" start=""1""><title>K1</title></programme>" &
                       "<programme channel=""drop"" start=""1""><title>D1</title></programme>" &
                       "<programme channel=""join"" start=""1""><title>J1</title></programme>" &
                       "<programme channel=""move"" start=""1""><title>M1</title></programme></tv>")
        Run("cfg.xml", "tv.xml", "a.xml")

        Dim cfg = Load("cfg.xml")
        ' Looking entries up by id works because every id in a.xml is distinct.
        Dim entry = Function(id As String) CType(cfg.SelectSingleNode("/config/channel[@id='" & id & "']"), XmlElement)
        entry("keep").SetAttribute("replace-name", "Kept")
        entry("drop").SetAttribute("action", "Ignore")
        entry("join").SetAttribute("action", "Merge")
        entry("join").SetAttribute("replace-id", "keep")
        entry("move").SetAttribute("replace-id", "moved")
        cfg.Save(Path.Combine(_dir, "cfg.xml"))
        Write("b.xml", Source("new", "New", "N1"))
        ' The second run must apply the edited entries and add one for the new b.xml.
        Run("cfg.xml", "tv.xml", "a.xml", "b.xml")

        Dim tv = Load("tv.xml")
        ' drop is ignored, join is folded into keep, and move appears under its new id.
        Assert.Equal({"keep", "moved", "new"}, Values(tv, "/tv/channel/@id"))
        ' replace-name replaces both original display names with a single one.
        Assert.Equal({"Kept"}, Values(tv, "/tv/channel[@id='keep']/display-name/text()"))
        Assert.Equal({"keep", "keep", "moved", "new"}, Values(tv, "/tv/programme/@channel"))
        ' The merged programme follows keep's own programme, in source order.
        Assert.Equal("J1", tv.SelectSingleNode("/tv/programme[2]/title").InnerText)
        ' Existing entries, the ignored one included, keep their order, and the new file's channel
        ' is appended.
        Assert.Equal({"keep", "drop", "join", "move", "new"}, Values(Load("cfg.xml"), "/config/channel/@id"))
    End Sub

    <Fact>
    Public Sub MalformedSourceReportsExceptionAndWritesNothing()
        Write("a.xml", Source("bbc1", "BBC One", "News"))
        ' Truncated XML makes the parser fail.
        Write("bad.xml", "<tv><channel")
        Dim output = Run("cfg.xml", "tv.xml", "a.xml", "bad.xml")
        Assert.StartsWith("Exception:" & vbLf & "Unexpected end of file", output)
        ' a.xml was valid, yet no guide and no config exist, so nothing is written once any source
        ' fails.
        Assert.False(File.Exists(Path.Combine(_dir, "tv.xml")))
        Assert.False(File.Exists(Path.Combine(_dir, "cfg.xml")))
    End Sub

    <Fact>
    Public Sub SameChannelInThreeFilesGetsDistinctReplaceIds()
        For Each f In {"a.xml", "b.xml", "c.xml"}
            ' An apostrophe in the id tests handling of quotes in ids.
            Write(f, Source("bbc'1", "BBC One", f))
        Next
        Run("cfg.xml", "tv.xml", "a.xml", "b.xml", "c.xml")
        ' Repeats across three files get _2 and _3 in argument order.
        Assert.Equal({"bbc'1", "bbc'1_2", "bbc'1_3"}, Values(Load("cfg.xml"), "/config/channel/@replace-id"))
        Assert.Equal({"bbc'1", "bbc'1_2", "bbc'1_3"}, Values(Load("tv.xml"), "/tv/channel/@id"))
    End Sub

End Class
