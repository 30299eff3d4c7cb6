Imports System.IO

''' <summary>The command line: IMPORT, the export of photos and the command options.</summary>
Public Class CommandLineTests

    <Fact>
    Public Sub ImportsAnEsriSourceIntoAVdfBesideIt()
        Dim d As String = NewFolder()
        File.Copy(WriteDrawing(d), d & "\site.MXD")
        WriteLines(d & "\net.GDB", "LAYER|Pipes", "LAYER|Valves", "POLYLINE|Pipes|1,1 2,2|0|ID=1", "POINT|Valves|3,3||ID=2")
        WriteLines(d & "\x.TXT", "a")
        RunProgram("IMPORT " & d & "\site.MXD", Settings(d))
        Assert.Equal(File.ReadAllLines(d & "\site.MXD"), File.ReadAllLines(d & "\site.VDF"))
        RunProgram("IMPORT " & d & "\net.GDB|Pipes", Settings(d))
        Assert.Equal({"LAYER|Pipes", "POLYLINE|Pipes|1,1 2,2|0|ID=1"}, File.ReadAllLines(d & "\net.VDF"))
        Dim iFiles As Integer = Directory.GetFiles(d).Length
        RunProgram("IMPORT " & d & "\x.TXT", Settings(d))
        Assert.Equal(iFiles, Directory.GetFiles(d).Length)
        ' A converter that fails before writing its log ends the wait all the same.
        RunProgram("IMPORT " & d & "\none.MXD", Settings(d))
    End Sub

    <Fact>
    Public Sub ExportsThePhotosTheDrawingNames()
        Dim d As String = NewFolder()
        WriteLines(d & "\job1.VDF", "PROPERTY|Source|C:\WF\User\Project\job1.JOB",
            "POINT|P|400000,300000||ID=P1|PHOTO=photo1.JPG", "POINT|P|400010,300000||ID=P2|PHOTO=photo2.JPG")
        WriteLines(d & "\photo1.JPG", "jpeg 1")
        ' The options and the quotes are taken out before the command is read.
        RunProgram(Chr(34) & d & "\job1.SHP" & Chr(34) & " -QUIET ?BOX 1,2,3,4?", Settings(d, "[THIRD]", "SSE=1"))
        Assert.Equal("jpeg 1", File.ReadAllText(d & "\job1\photo1.JPG").Trim())
        Assert.Equal("photo2.JPG missing from P2", File.ReadAllText(d & "\job1\MissingPhotos.LST").Trim())
        Assert.Equal({"P1," & d & "\job1\photo1.JPG"}, File.ReadAllLines(d & "\job1\job1.CSV"))
        ' Once every photo is there, the list goes.
        WriteLines(d & "\photo2.JPG", "jpeg 2")
        RunProgram(d & "\job1.SHP", Settings(d))
        Assert.True(File.Exists(d & "\job1\photo2.JPG"))
        Assert.False(File.Exists(d & "\job1\MissingPhotos.LST"))
        ' Left in place, the photos there are neither missing nor unmapped.
        RunProgram(d & "\job1.SHP", Settings(d, "[PHOTO]", "DontCopy=1", "[THIRD]", "SSE=1"))
        Assert.False(File.Exists(d & "\job1\MissingPhotos.LST"))
        Assert.Equal({"P1," & d & "\photo1.JPG", "P2," & d & "\photo2.JPG"}, File.ReadAllLines(d & "\job1.CSV"))
    End Sub

End Class
