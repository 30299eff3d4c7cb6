' Renames layers and extended properties in a VDPro drawing according to an INI file.
' ReplaceAllFeatureOnWayOut looks up each unfrozen layer other than 0 in the INOUTFEATCHANGE
' section. For each mapping found, ReplaceFeatureOnWayOut moves the selected entities to the new
' layer and renames the listed properties, reformatting date values as it goes.
Imports VDProLib5

Module modReals
    'Real data stuff
    Private Function vdSafeLayer(ByRef VD As AxVDProLib5.AxVDPro, ByRef strLayerName As String) As vdLayer
        ' Finds or adds the layer and leaves it as the active layer.
        vdSafeLayer = VD.ActiveDocument.Layers.FindName((strLayerName))
        If vdSafeLayer Is Nothing Then vdSafeLayer = VD.ActiveDocument.Layers.Add((strLayerName))
        VD.ActiveDocument.ActiveLayer = strLayerName

    End Function


    ''' <summary>
    ''' Eight digits are read as YYYYMMDD and returned as DD/MM/YYYY; anything else comes back
    ''' unchanged.
    ''' </summary>
    Private Function ValidateDate(ByRef str As String) As String
        If AllDigits(str) And Len(str) = 8 Then

            ValidateDate = Mid(str, 7, 2) & "/" & Mid(str, 5, 2) & "/" & Mid(str, 1, 4)
        Else
            ValidateDate = str
        End If
    End Function

    ''' <summary>
    ''' Renames only the first property whose name matches strFieldNameOld, ignoring letter case. A
    ''' new name containing Date also has its value passed through ValidateDate, and a message box
    ''' reports when nothing matches.
    ''' </summary>
    Private Sub ReplaceXpropertyName(ByRef myFig As vdFigure, ByRef strFieldNameOld As String, ByRef strFieldNameNew As String)
        Dim myXprop As VDProLib5.vdXProperty

        For Each myXprop In myFig.XProperties

            If UCase(myXprop.Name) = UCase(strFieldNameOld) Then
                myXprop.Name = strFieldNameNew


                If PBInStr(myXprop.Name, "Date") Then myXprop.Value = ValidateDate(CStr(myXprop.Value))

                Exit Sub
            End If
        Next
        MsgBox(strFieldNameOld & " Not found to replace")
    End Sub


    Public Sub ReplaceFeatureOnWayOut(ByRef VD As AxVDProLib5.AxVDPro, ByRef strOldFeature As String, ByRef strNewFeature As String, ByRef strFields As String)
        'replaces the feature for the on way out drawings
        Dim myFig As VDProLib5.vdFigure
        Dim myInsert As VDProLib5.vdInsert
        Dim myPoint As VDProLib5.vdPoint
        Dim myPoly As VDProLib5.vdPolyline
        Dim mySelection As VDProLib5.vdSelection
        Dim myFilterObj As vdFilterObject

        Dim strOLD, strNew As String
        Dim i As Short


        ' Entities are picked through a filter built from strOldFeature; if none are selected, the
        ' call ends without creating the new layer.
        myFilterObj = VD.ActiveDocument.Selections.CreateFilter(New Object() {}, strOldFeature)
        mySelection = VD.ActiveDocument.Selections.FilterSelect("BELLEMEX", myFilterObj)
        If mySelection.Count = 0 Then Exit Sub

        For Each myFig In mySelection

            myFig.LayerName = vdSafeLayer(VD, strNewFeature).LayerName
            ' With no field list, only the layer changes.
            If strFields = "" Then Continue For

            ' Each comma-separated entry in strFields holds an old and a new property name, taken
            ' as pf fields 0 and 1.
            For i = 0 To GetCharCount(strFields, ",")
                strOLD = PButils.pf(0, PButils.ef(i, strFields))
                strNew = PButils.pf(1, PButils.ef(i, strFields))

                ReplaceXpropertyName(myFig, strOLD, strNew)

            Next i
        Next

    End Sub
    Public Sub ReplaceAllFeatureOnWayOut(ByRef VD As AxVDProLib5.AxVDPro, ByRef strINI As String)
        Dim myLay As VDProLib5.vdLayer
        Dim strOLD, strNew, strFields As String


        For Each myLay In VD.ActiveDocument.Layers
            ' Frozen layers and layer 0 are skipped. The layer name is the INI key, and its field
            ' list is read from the same key with _Fields appended.
            If Not myLay.Frozen And myLay.LayerName <> "0" Then


                strOLD = myLay.LayerName
                strNew = GetINI("INOUTFEATCHANGE", strOLD, strINI)
                If strNew <> "" Then
                    strFields = GetINI("INOUTFEATCHANGE", strOLD & "_Fields", strINI)
                    ReplaceFeatureOnWayOut(VD, strOLD, strNew, strFields)
                End If

            End If
        Next


    End Sub

End Module
