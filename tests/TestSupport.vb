Imports System.IO

' The program keeps its settings and Dir() listings in shared state: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Folders, drawings and settings for the tests, and readers of the packages the program writes.
''' Paths are written with backslashes, as the program takes them (the tests run under
''' MONO_IOMAP=all).
''' </summary>
Friend Module TestSupport

    ''' <summary>A new empty folder, with no dot in its path.</summary>
    Function NewFolder() As String
        NewFolder = "\tmp\gistest_" & Guid.NewGuid().ToString("N")
        Directory.CreateDirectory(NewFolder)
    End Function

    ''' <summary>A layered drawing with one of each kind of entity, at real-world coordinates.</summary>
    Function WriteDrawing(ByVal d As String) As String
        WriteDrawing = d & "\roads.VDF"
        WriteLines(WriteDrawing,
            "# a layered drawing",
            "PROPERTY|Source|C:\WF\User\Project\job.JOB",
            "BLOCK|TREE", "CIRCLE|0|0,0|1|", "LINE|0|-1,0 1,0||", "ENDBLOCK",
            "POLYLINE|ROADS|400000,300000 400100,300050 400500,300050|0",
            "POLYLINE|BUILDINGS|400010,300010 400030,300010 400030,300030 400010,300030|1",
            "LINE|ROADS|400200,300200 400250,300260||",
            "POINT|SPOTS|400300,300300||",
            "INSERT|TREES|400400,300400|TREE,2|",
            "TEXT|NAMES|400050,300080|2.5,0,0,0,High Street|",
            "CIRCLE|TREES|400600,300600|5|",
            "ARC|TREES|400700,300700|10,0,1.5707963|")
    End Function

    ''' <summary>A text file with Windows line ends.</summary>
    Sub WriteLines(ByVal sPath As String, ParamArray sLines() As String)
        Directory.CreateDirectory(GISinterpreter.directorynameonly(sPath))
        File.WriteAllText(sPath, String.Join(vbCrLf, sLines) & vbCrLf)
    End Sub

    ''' <summary>The settings a user's fm.ini holds, with these lines added.</summary>
    Function Settings(ByVal d As String, ParamArray sLines() As String) As String()
        Return {"[GENERAL]", "ATPDirectory=" & d, "SymbolsDirectory=" & d, "TempDirectory=" & d & "\temp", "[ESRI]", "ARC10=0"}.Concat(sLines).ToArray()
    End Function

    ''' <summary>
    ''' Runs the program as a user would, from a copy of its folder holding fm.ini with these lines;
    ''' returns that folder once the program has ended.
    ''' </summary>
    Function RunProgram(ByVal sCommand As String, ParamArray sIniLines() As String) As String
        RunProgram = NewFolder()
        Dim sFrom As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "program")
        For Each sFile As String In Directory.GetFiles(sFrom, "*", SearchOption.AllDirectories)
            Dim sTo As String = RunProgram & "\" & sFile.Substring(sFrom.Length + 1)
            Directory.CreateDirectory(Path.GetDirectoryName(sTo))
            File.Copy(sFile, sTo)
        Next
        WriteLines(RunProgram & "\fm.ini", sIniLines)
        Using p As Process = Process.Start(New ProcessStartInfo("mono", Chr(34) & RunProgram.Replace("\", "/") & "/GISinterpreter.exe" & Chr(34) & " " & String.Join(" ", sCommand.Split(" "c).Select(AddressOf Quoted))) With {.UseShellExecute = False})
            Assert.True(p.WaitForExit(120000), "the program did not end")
        End Using
    End Function

    ''' <summary>One word of the command, quoted as Mono reads a command line (backslash escapes).</summary>
    Private Function Quoted(ByVal sArg As String) As String
        Return Chr(34) & sArg.Replace("\", "\\").Replace(Chr(34), "\" & Chr(34)) & Chr(34)
    End Function

    ''' <summary>fm.ini in the folder with these lines, taken as Main takes it.</summary>
    Sub UseSettings(ByVal sFolder As String, ParamArray sLines() As String)
        WriteLines(sFolder & "\fm.ini", sLines)
        GISinterpreter.INIutils.LocalIniFileName = sFolder & "\fm.ini"
        GISinterpreter.modGISexporter.TMPdir = sFolder
    End Sub

    ''' <summary>
    ''' Converts as frmZSelect.ConvertToGRP does: the target's folder made, a frmGRP made, Start
    ''' called, the form closed.
    ''' </summary>
    Sub Convert(ByVal sVDF As String, ByVal sTarget As String, Optional ByVal sStyling As String = "")
        Directory.CreateDirectory(GISinterpreter.directorynameonly(sTarget))
        Dim frm As New GISinterpreter.frmGRP
        frm.Start(sVDF, sTarget, sStyling)
        frm.Close()
    End Sub

End Module

''' <summary>One record of a PMM tile: a line (its vertices), a text, or an area.</summary>
Friend Class TileRecord
    Public Type As Byte, ID1 As Integer, ID2 As Integer, Theme As Byte, FeatureCode As Byte, Make As Byte
    Public Points As New List(Of Double())
    Public Text As String, Height As Short, Orientation As Short
End Class

Friend Class Tile
    Public Name As String, Length As Long, Version As Byte
    Public MinX, MinY, MaxX, MaxY, CellSize As Double
    Public Records As New List(Of TileRecord)
End Class

Friend Module PackageReader

    ''' <summary>Unpacks the folder's bag with UnGroupBag and reads every tile it held.</summary>
    Function ReadTiles(ByVal sFolder As String) As List(Of Tile)
        Assert.Empty(Directory.GetFiles(sFolder, "*.PMM"))
        GISinterpreter.modGRPfuncs.UnGroupBag(sFolder, False)
        ReadTiles = New List(Of Tile)
        For Each sFile As String In Directory.GetFiles(sFolder, "*.PMM")
            Dim t As New Tile With {.Name = Path.GetFileName(sFile), .Length = New FileInfo(sFile).Length}
            Using r As New BinaryReader(File.OpenRead(sFile))
                t.Version = r.ReadByte()
                t.MinX = r.ReadDouble() : t.MinY = r.ReadDouble() : t.MaxX = r.ReadDouble() : t.MaxY = r.ReadDouble()
                t.CellSize = r.ReadDouble()
                Do While r.BaseStream.Position < r.BaseStream.Length
                    Dim rec As New TileRecord With {.Type = r.ReadByte(), .ID1 = r.ReadInt32(), .ID2 = r.ReadInt32()}
                    Dim iLen As Short = r.ReadInt16()
                    rec.Theme = r.ReadByte() : rec.FeatureCode = r.ReadByte() : rec.Make = r.ReadByte()
                    If t.Name.EndsWith("A.PMM") Then
                        rec.Points.Add({r.ReadDouble(), r.ReadDouble()}) : rec.Points.Add({r.ReadDouble(), r.ReadDouble()})
                        For i As Integer = 1 To r.ReadInt16() : r.ReadBytes(18) : Next
                    ElseIf rec.Type = 3 Then
                        rec.Points.Add({r.ReadDouble(), r.ReadDouble()})
                        rec.Height = r.ReadInt16() : rec.Orientation = r.ReadInt16()
                        rec.Text = New String(r.ReadChars(iLen - 20))
                    Else
                        Dim n As Short = r.ReadInt16()
                        rec.Points.Add({r.ReadDouble(), r.ReadDouble()})
                        For i As Integer = 2 To n
                            Dim p As Double() = rec.Points(rec.Points.Count - 1)
                            rec.Points.Add({p(0) + r.ReadInt16() / 100, p(1) + r.ReadInt16() / 100})
                        Next
                    End If
                    t.Records.Add(rec)
                Loop
            End Using
            ReadTiles.Add(t)
        Next
    End Function

    Function AllRecords(ByVal tiles As List(Of Tile)) As List(Of TileRecord)
        Return tiles.SelectMany(Function(t) t.Records).ToList()
    End Function

    ''' <summary>The records of a GRP file: min x, min y, max x, max y and type of each.</summary>
    Function ReadGroup(ByVal sGRP As String) As List(Of Double())
        ReadGroup = New List(Of Double())
        Dim b As Byte() = File.ReadAllBytes(sGRP)
        For i As Integer = 0 To b.Length - 96 Step 96
            ReadGroup.Add({BitConverter.ToDouble(b, i + 48), BitConverter.ToDouble(b, i + 56), BitConverter.ToDouble(b, i + 72), BitConverter.ToDouble(b, i + 80), BitConverter.ToInt16(b, i + 40)})
        Next
    End Function

End Module
