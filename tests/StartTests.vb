Imports System.IO
Imports TORTERIO.OOC.OOCAcad

''' <summary>
''' Runs the plugin twice: once inside a separate host process driven through standard input, and
''' once by calling the session directly in-process.
''' </summary>
Public Class StartTests
    <Fact>
    Public Sub StartCommand_RefusesTheLicence_AndTheHostGoesOn()
        Dim exe = Path.Combine(RepoRoot, "stubs", "AcadHostExample", "bin", "Debug", "net48", "AcadHostExample.exe")
        Dim dll = GetType(OOC_UiMain).Assembly.Location
        ' Both paths are quoted so spaces survive; mono runs the host exe with the plugin assembly
        ' as its argument.
        Dim psi As New ProcessStartInfo("mono", """" & exe & """ """ & dll & """") With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .UseShellExecute = False}
        Using p = Process.Start(psi)
            p.StandardInput.WriteLine("PLINE")
            p.StandardInput.WriteLine("0,0")
            p.StandardInput.WriteLine("10,0")
            ' The empty line ends the PLINE point prompts before LIST runs.
            p.StandardInput.WriteLine("")
            p.StandardInput.WriteLine("LIST")
            p.StandardInput.WriteLine("QUIT")
            ' ReadToEnd blocks until the host closes its output, so QUIT must be sent first.
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit(60000)
            Assert.Contains("Fehler bei Registrierung der OoC-Lizenz", output)
            Assert.Contains("Fehler beim Registrieren von OoC", output)
            ' The drawn polyline must still be listed, so the host kept running after both licence
            ' errors.
            Assert.Contains("LWPOLYLINE", output.ToUpper())
        End Using
    End Sub

    <Fact>
    Public Sub SessionBehindTheCheck_ShowsThePaletteWithTheConfigurationTree()
        ' Start runs before ShowTab, which then must show a visible palette with a filled tree.
        OOCSession.Start()
        OOCSession.ShowTab(OOC_UiMain.OOCMainUI)
        Assert.True(OOC_UiMain.OOCMainUI.TREE_OOCObjectStructure.Nodes.Count > 0)
        Assert.True(OOC_UiMain.OOCMainUI.Visible)
    End Sub
End Class
