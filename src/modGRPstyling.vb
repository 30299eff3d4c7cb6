' Reads and writes list settings from an INI-style file and draws annotation text from extended
' properties into a VDPro drawing. Each Load/Save pair uses numbered keys starting at 1, with a
' name and a True/False flag in each value, so a saved CheckedListBox reloads with the same
' checks. AnnoFeatures walks the document's entities and uses GetXpropValues to collect each one's
' checked property values. It picks a position, height and angle by entity type, using
' vdGetPolyCentrePoint for polylines, and hands them to AddTextBlock. SafeLayer both finds or
' creates a layer and makes it active, which the relayering and annotation code depend on.
Imports Microsoft.VisualBasic.Compatibility.VB6.Support
Imports VDProLib5

Module modGRPstyling

    Private Const PI As Double = 3.14159265358979

    ''' <summary>
    ''' Fills lstStyle from the LAYERS section, whose keys run 1, 2, 3 and stop at the first empty
    ''' value; commas in each entry become tabs. A file with a TXT extension leaves the list empty,
    ''' without even the default row.
    ''' </summary>
    Public Sub LoadLayers(ByRef strFile As String, ByRef lstStyle As List(Of String), ByRef bAddDefault As Boolean)
        Dim strLayer As String
        Dim i As Short


        lstStyle.Clear()

        i = 1

        If UCase(PButils.extensiononly(strFile)) = "TXT" Then
            Exit Sub
        End If

        ' Stays -1 unless some entry's first field is DEFAULT in any letter case; it only decides
        ' whether the fallback row below is appended.
        Dim lDefault As Integer = -1

        Do
            strLayer = GetINI("LAYERS", i, strFile)
            If strLayer = "" Then Exit Do

            lstStyle.Add(Replace(strLayer, ",", vbTab))
            If UCase(PButils.ef(0, strLayer)) = "DEFAULT" Then lDefault = i
            i = i + 1
        Loop Until False

        If bAddDefault Then
            ' Fallback style row of seven tab-separated fields, appended after the file's entries.
            If lDefault = -1 Then lstStyle.Add("DEFAULT" & vbTab & "Blue" & vbTab & "Blue" & vbTab & "Blue" & vbTab & "0" & vbTab & "-1" & vbTab & "0")
        End If
    End Sub

    ''' <summary>
    ''' Reads MOBILEATTRIBS keys from 1 upward until one is empty. The item text is the first field,
    ''' and the box is checked only when the second field is exactly True, the text
    ''' SaveMobileAttributes writes for a checked item.
    ''' </summary>
    Public Sub LoadMobileAttributes(ByRef strFile As String, ByRef lstOptimisedXprops As CheckedListBox)
        Dim strLayer As String
        Dim i As Short

        lstOptimisedXprops.Items.Clear()

        i = 1

        Do
            strLayer = GetINI("MOBILEATTRIBS", i, strFile)

            If strLayer = "" Then Exit Sub

            lstOptimisedXprops.Items.Add(PButils.ef(0, strLayer))
            If ef(1, strLayer) = "True" Then lstOptimisedXprops.SetItemChecked(lstOptimisedXprops.Items.Count - 1, True)

            i = i + 1

        Loop Until False
    End Sub

    Public Sub SaveMobileAttributes(ByRef strFile As String, ByRef lstOptimisedXprops As CheckedListBox)
        Dim strLayer As String
        Dim i As Short

        For i = 0 To lstOptimisedXprops.Items.Count - 1
            strLayer = GetItemString(lstOptimisedXprops, i) & "," & lstOptimisedXprops.GetItemChecked(i)
            ' Keys are i + 1 so the 0-based list index matches the 1-based numbering the loader
            ' starts from.
            SetINI("MOBILEATTRIBS", i + 1, strLayer, strFile)
        Next
    End Sub


    ''' <summary>
    ''' Same key scheme and True test as LoadMobileAttributes, applied to the ANNOTATIONS section.
    ''' </summary>
    Public Sub LoadAnnotations(ByRef strFile As String, ByRef lstAnnotationFields As CheckedListBox)
        Dim strLayer As String
        Dim i As Short

        lstAnnotationFields.Items.Clear()

        i = 1

        Do
            strLayer = GetINI("ANNOTATIONS", i, strFile)

            If strLayer = "" Then Exit Sub

            lstAnnotationFields.Items.Add(PButils.ef(0, strLayer))
            If ef(1, strLayer) = "True" Then lstAnnotationFields.SetItemChecked(lstAnnotationFields.Items.Count - 1, True)

            i = i + 1

        Loop Until False
    End Sub

    Public Sub SaveAnnotations(ByRef strFile As String, ByRef lstAnnotationFields As CheckedListBox)
        Dim strLayer As String
        Dim i As Short

        For i = 0 To lstAnnotationFields.Items.Count - 1
            strLayer = GetItemString(lstAnnotationFields, i) & "," & lstAnnotationFields.GetItemChecked(i)
            SetINI("ANNOTATIONS", i + 1, strLayer, strFile)
        Next
    End Sub


    ''' <summary>
    ''' Returns the named layer, adding it when FindName gives Nothing, and in every case leaves
    ''' that layer as the document's active layer.
    ''' </summary>
    Private Function SafeLayer(ByRef VD As AxVDProLib5.AxVDPro, ByRef strLayername As String) As VDProLib5.vdLayer

        SafeLayer = VD.ActiveDocument.Layers.FindName(strLayername)
        If SafeLayer Is Nothing Then SafeLayer = VD.ActiveDocument.Layers.Add(strLayername)
        VD.ActiveDocument.ActiveLayer = strLayername

    End Function


    ''' <summary>
    ''' Moves each entity that has an extended property named strProp onto the layer named by that
    ''' property's value, creating layers as needed; since SafeLayer activates each one, the last
    ''' layer used stays active afterwards.
    ''' </summary>
    Public Sub RelayerVDFonXprop(ByRef strProp As String, ByRef VD As AxVDProLib5.AxVDPro)
        Dim myFig As VDProLib5.vdFigure
        Dim myXprop As VDProLib5.vdXProperty


        For Each myFig In VD.ActiveDocument.Entities
            If myFig.XProperties.Count > 0 Then
                myXprop = myFig.XProperties.FindName(strProp)
                If Not myXprop Is Nothing Then
                    myFig.LayerName = SafeLayer(VD, CStr(myXprop.Value)).LayerName

                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Writes strValues as text at insertionPt. In row mode each comma-separated value gets its own
    ''' line, stepping down by 1.1 text heights: with height 2 and a start at y 100, lines sit at
    ''' 100, 97.8 and 95.6. Otherwise it builds one line, centred on the point and turned to follow
    ''' the bearing.
    ''' </summary>
    Private Sub AddTextBlock(ByRef VD As AxVDProLib5.AxVDPro, ByVal strFields As String, ByVal strValues As String, ByVal insertionPt As Object, ByVal bPrefix As Boolean, ByVal dTxtHgt As Double, ByVal bearing As Double, ByVal bRows As Boolean)

        Dim myText As VDProLib5.vdText
        Dim strT As String
        Dim i As Short


        If bRows Then
            ' The number of values is the comma count plus one: "a,b,c" has two commas, so i runs
            ' 0 to 2.
            For i = 0 To GetCharCount(strValues, ",")

                If bPrefix Then
                    strT = ef(i, strFields) & ":" & ef(i, strValues)
                Else
                    strT = ef(i, strValues)
                End If

                myText = VD.ActiveDocument.Entities.AddText((strT), insertionPt, dTxtHgt)
                ' Changes the point array itself, so the next AddText starts lower.
                insertionPt(1) = insertionPt(1) - dTxtHgt * 1.1
            Next
        Else

            strT = ""

            ' With field names, each value is written as field:value when bPrefix is set; without
            ' them the value string is used as given and bPrefix has no effect.
            If strFields <> "" Then
                For i = 0 To GetCharCount(strFields, ",")
                    If i > 0 Then strT = strT & ","
                    If bPrefix Then
                        strT = strT & ef(i, strFields) & ":" & ef(i, strValues)
                    Else
                        strT = strT & ef(i, strValues)
                    End If
                Next
            Else
                strT = strValues
            End If

            myText = VD.ActiveDocument.Entities.AddText((strT), insertionPt, dTxtHgt)


            ' Bearings between PI and 2PI are turned half a circle so the text never reads upside
            ' down: 3PI/2 becomes PI/2, and both give a rotation of PI/2 - PI/2 = 0.
            If bearing > PI And bearing < PI * 2 Then bearing = bearing - PI

            myText.Rotation = PI / 2 - bearing

            myText.HorJustify = VdConstHorJust.vdMidText ' before we changed text messed up alignment
            myText.VerJustify = VdConstVerJust.VdVerMidText
        End If

    End Sub


    ''' <summary>
    ''' Joins with commas, in list order, the trimmed values of the extended properties named by the
    ''' checked items of lst. Checked names that the figure lacks are left out entirely, so a
    ''' value's position does not show which item it came from. The joined text is finished by
    ''' strcat with -1.
    ''' </summary>
    Public Function GetXpropValues(ByRef myFig As VDProLib5.vdFigure, ByRef lst As CheckedListBox) As String
        Dim myProp As VDProLib5.vdXProperty
        Dim i As Short
        Dim strT As String = ""

        GetXpropValues = ""

        For i = 0 To lst.Items.Count - 1
            If lst.GetItemChecked(i) Then

                myProp = myFig.XProperties.FindName(GetItemString(lst, i))
                If myProp IsNot Nothing Then

                    strT = Trim(myProp.Value)

                    ' Only values containing a decimal point go through RemoveTrailing with "0",
                    ' so whole numbers such as 100 keep their zeros.
                    If InStr(strT, ".") > 0 Then strT = RemoveTrailing(strT, "0")

                    GetXpropValues = GetXpropValues & strT & ","
                End If

            End If
        Next
        GetXpropValues = strcat(GetXpropValues, -1)
    End Function

    ''' <summary>
    ''' Takes x and y from indexes 0 and 1 of each point and passes them to Bearing with vector set
    ''' to False.
    ''' </summary>
    Public Function vdBearing(p1, p2) As Double

        Dim x1, y1, x2, y2 As Double
        Dim vector As Boolean

        x1 = p1(0)
        y1 = p1(1)
        x2 = p2(0)
        y2 = p2(1)

        vector = False
        'all vd points an array variable p,2 the x and y.
        vdBearing = Bearing(x1, y1, x2, y2, vector)

    End Function

    Public Function vdDist(p1, p2) As Double
        Dim x1, y1, x2, y2 As Double

        x1 = p1(0)
        y1 = p1(1)
        x2 = p2(0)
        y2 = p2(1)

        vdDist = dist(x1, y1, x2, y2)


    End Function
    ''' <summary>
    ''' Returns the midpoint of the polyline's middle segment and, through the ByRef arguments, that
    ''' segment's bearing and whether the first and last vertices lie more than 100 units apart.
    ''' </summary>
    Public Function vdGetPolyCentrePoint(ByRef myPoly As VDProLib5.vdPolyline, ByRef b As Double, ByRef bIsLong As Boolean) As Object


        Dim poi(), p1, p2, centrepoint As Object

        'get bearings and insertion point
        Dim iStart As Integer
        ' (n - 1) / 2 is a floating division rounded into an Integer with banker's rounding. Four
        ' vertices give 1.5, rounded to 2, so segment 2-3 is used. Five give 2 (segment 2-3), and
        ' two give 0.5, rounded to 0 (segment 0-1).
        iStart = (myPoly.GetNumVerticies - 1) / 2

        p1 = myPoly.GetVertexAt(iStart)
        p2 = myPoly.GetVertexAt(iStart + 1)
        b = vdBearing(p1, p2)

        poi = {(p1(0) + p2(0)) / 2, (p1(1) + p2(1)) / 2}
        centrepoint = poi


        p1 = myPoly.GetVertexAt(0)
        p2 = myPoly.GetVertexAt(myPoly.GetNumVerticies - 1)
        ' Measured in a straight line between the two ends, so a polyline that loops back near its
        ' start never counts as long, whatever its length along the path.
        If vdDist(p1, p2) > 100 Then bIsLong = True Else bIsLong = False

        Return centrepoint
    End Function

    ''' <summary>
    ''' Returns "" when the document has more than three layers; otherwise it returns the first
    ''' layer not named 0, or "" if there is none.
    ''' </summary>
    Public Function GetMajorLayer(ByRef VD As AxVDProLib5.AxVDPro) As String
        Dim myLay As VDProLib5.vdLayer

        GetMajorLayer = ""

        If VD.ActiveDocument.Layers.Count > 3 Then Exit Function

        For Each myLay In VD.ActiveDocument.Layers
            If myLay.LayerName <> "0" Then
                GetMajorLayer = myLay.LayerName
                Exit Function
            End If
        Next

    End Function


    ''' <summary>
    ''' A dDefTextHgt of -1 means no fixed height, so each entity type picks its own.
    ''' </summary>
    Public Sub AnnoFeatures(ByRef VD As AxVDProLib5.AxVDPro, ByRef lstAnnotationFields As ListBox, ByRef dDefTextHgt As Double)


        Dim dTxtHgt As Double
        Dim insertionPt As Object

        Dim i As Integer
        Dim myFig As VDProLib5.vdFigure
        Dim myPoint As VDProLib5.vdPoint
        Dim myInsert As VDProLib5.vdInsert
        Dim myPoly As VDProLib5.vdPolyline
        Dim ctr As Short
        Dim bearing As Double
        Dim bIsLong As Boolean
        Dim bRows As Boolean
        Dim bAddText As Boolean
        Dim strT As String
        Dim bPrefix As Boolean = False

        VD.Actions.DisableRedraw = True

        ' FEATURE_ANNO is made the active layer before any text is added.
        SafeLayer(VD, "FEATURE_ANNO")

        ' The upper bound is evaluated once, so text entities added inside the loop are never
        ' visited themselves.
        For i = 0 To VD.ActiveDocument.Entities.Count - 1
            myFig = VD.ActiveDocument.Entities.Item(i)

            strT = GetXpropValues(myFig, lstAnnotationFields)
            If strT <> "" Then

                ' Reset for each entity. Types not handled below leave bAddText False and get no
                ' text, but they still count towards ctr.
                bearing = 0
                bRows = True
                bAddText = False
                Select Case myFig.Type

                    Case "VDPOINT"
                        myPoint = myFig
                        insertionPt = myPoint.insertionPoint
                        If dDefTextHgt = -1 Then dTxtHgt = 1 Else dTxtHgt = dDefTextHgt
                        bAddText = True

                    Case "VDINSERT"
                        myInsert = myFig
                        insertionPt = myInsert.insertionPoint
                        ' Text sits one Xscale to the right of the block, and its height defaults
                        ' to a third of Xscale: Xscale 3 gives height 1, placed 3 units right.
                        insertionPt(0) = insertionPt(0) + myInsert.Xscale
                        If dDefTextHgt = -1 Then
                            dTxtHgt = myInsert.Xscale / 3
                        Else
                            dTxtHgt = dDefTextHgt
                        End If
                        bAddText = True

                    Case "VDPOLYLINE"
                        myPoly = myFig
                        insertionPt = myPoly.GetVertexAt(myPoly.GetNumVerticies - 1)
                        bAddText = True


                        ' Replaces the end-vertex point set above; the text becomes one centred
                        ' line along the middle segment, with its bearing set by this call.
                        insertionPt = vdGetPolyCentrePoint(myPoly, bearing, bIsLong)
                        bRows = False

                        If dDefTextHgt = -1 Then
                            dTxtHgt = 1
                        Else
                            dTxtHgt = dDefTextHgt
                        End If

                        'if a long line give it a good size for annotation
                        If bIsLong And dDefTextHgt = -1 Then dTxtHgt = dTxtHgt * 5

                End Select

                If bAddText Then AddTextBlock(VD, "", (strT), insertionPt, bPrefix, dTxtHgt, bearing, bRows)
                ctr = ctr + 1
            End If

            ' After every 501 annotated entities the loop waits a second and beeps before it
            ' continues.
            If ctr > 500 Then
                PauseForSecs(1)
                ctr = 0
                Beep()
            End If
        Next
        VD.Actions.DisableRedraw = False


    End Sub

End Module
