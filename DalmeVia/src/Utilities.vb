' Exposes the grid contouring routine to COM callers through a class whose CONTOUR method hands
' every argument to the module's initializer, which traces the isolines and fills the caller's
' output arrays.
Imports System.Runtime.InteropServices

''' <summary>
''' AutoDual generates a dual class interface, so both late-bound and early-bound COM clients can
''' call the members.
''' </summary>
<ClassInterface(ClassInterfaceType.AutoDual)>
Public Class Utilities

    ''' <summary>
    ''' COM activation needs a public parameterless constructor.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Sub CONTOUR(ByRef GridValues(,) As Single, ByRef GridOrient As Single, ByRef GridTilt As Single, ByRef GridXoffset As Double, ByRef GridYoffset As Double, ByRef GridZoffset As Double, ByRef GridSpcLr As Single, ByRef GridSpcTb As Single, ByRef IsoValues() As Single, ByRef IsoColors() As Integer, ByRef Labels As Boolean, ByRef LabelIncr As Single, ByRef IsoSegX1() As Double, ByRef IsoSegY1() As Double, ByRef IsoSegZ1() As Double, ByRef IsoSegX2() As Double, ByRef IsoSegY2() As Double, ByRef IsoSegZ2() As Double, ByRef IsoSegColor() As Integer, ByRef IsoLabelX() As Double, ByRef IsoLabelY() As Double, ByRef IsoLabelZ() As Double, ByRef IsoLabelColor() As Integer, ByRef IsoLabel() As String, ByRef LabelProximityCheck As Single)

        ' Inputs are read from index 1; the ByRef output arrays are redimensioned with their upper
        ' bound equal to the segment or label count, leaving slot 0 unused.
        DalmeVia.CONTOUR.gsbInitialize(GridValues, GridOrient, GridTilt, GridXoffset, GridYoffset, GridZoffset, GridSpcLr, GridSpcTb, IsoValues, IsoColors, Labels, LabelIncr, IsoSegX1, IsoSegY1, IsoSegZ1, IsoSegX2, IsoSegY2, IsoSegZ2, IsoSegColor, IsoLabelX, IsoLabelY, IsoLabelZ, IsoLabelColor, IsoLabel, LabelProximityCheck)

    End Sub
End Class
