' Stand-in for AutoCAD's application object, which a plug-in hands to LicenseOptions.AcadAppCOM.
' It holds one drawing whose model space counts the objects added to it; License.TrialOK reads
' ActiveDocument.ModelSpace.Count.
Namespace AutoCAD
    Public Class AcadApplication
        Public ReadOnly Property ActiveDocument As New AcadDocument
    End Class

    Public Class AcadDocument
        Public ReadOnly Property ModelSpace As New AcadModelSpace
    End Class

    Public Class AcadModelSpace
        Private ReadOnly mObjects As New List(Of Double())

        Public Function AddPoint(point As Double()) As Object
            mObjects.Add(point)
            Return point
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mObjects.Count
            End Get
        End Property
    End Class
End Namespace
