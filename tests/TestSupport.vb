Imports System.IO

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

    ''' <summary>A text file with Windows line ends.</summary>
    Sub WriteLines(ByVal sPath As String, ParamArray sLines() As String)
        Directory.CreateDirectory(GISinterpreter.directorynameonly(sPath))
        File.WriteAllText(sPath, String.Join(vbCrLf, sLines) & vbCrLf)
    End Sub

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
