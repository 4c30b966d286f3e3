' Walks the top-level feature list of the active document and hides or shows every sketch and
' reference plane it finds, according to the HideUnhide argument. Each match is selected by name,
' with the selection cleared before and after. This way the blank or unblank call acts only on
' that one entity.
Imports SolidWorks.Interop.sldworks

Namespace HideUnhideSketchPlane
    Public Class HideUnhideSketchPlane
        Public Enum HideUnhide
            Hide
            Unhide
        End Enum

        Public Shared Sub SketchPlane(context As IContext, hide As HideUnhide)
            Dim doc As SolidWorks.Interop.sldworks.ModelDoc2
            Dim swfeat As SolidWorks.Interop.sldworks.Feature

            doc = DirectCast(context.SwApp.ActiveDoc, ModelDoc2)

            ' Only FirstFeature and GetNextFeature are followed, so sketches nested under other
            ' features are not visited.
            swfeat = DirectCast(doc.FirstFeature, Feature)

            Do While Not swfeat Is Nothing
                Dim tName As String = swfeat.GetTypeName2
                Select Case tName
                    ' 2D and 3D sketch type names are treated alike and both select with the
                    ' SKETCH type.
                    Case "ProfileFeature", "3DProfileFeature"
                        doc.ClearSelection2(True)
                        doc.SelectByID(swfeat.Name, "SKETCH", 0, 0, 0)
                        Select Case hide
                            Case HideUnhide.Hide
                                doc.BlankSketch()
                            Case HideUnhide.Unhide
                                doc.UnblankSketch()
                        End Select
                        doc.ClearSelection2(True)

                    Case "RefPlane"
                        doc.ClearSelection2(True)
                        doc.SelectByID(swfeat.Name, "PLANE", 0, 0, 0)

                        Select Case hide
                            Case HideUnhide.Hide
                                doc.BlankRefGeom()
                            Case HideUnhide.Unhide
                                doc.UnBlankRefGeom()
                        End Select
                        doc.ClearSelection2(True)
                End Select
                swfeat = swfeat.GetNextFeature
            Loop

            doc.Extension.RunCommand(2555, "")
        End Sub
    End Class
End Namespace
