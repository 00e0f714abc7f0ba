' Stand-in for ESRI.ArcGIS.Desktop.AddIns.Button, the base class of an add-in's button, and for
' the COM release call: ArcMap calls OnUpdate to enable the button and OnClick when it is pressed.

Namespace ESRI.ArcGIS.Desktop.AddIns

  Public MustInherit Class Button

    Public Property Enabled As Boolean = True

    Protected Overridable Sub OnClick()
    End Sub

    Protected Overridable Sub OnUpdate()
    End Sub

    Friend Sub Update()
      OnUpdate()
    End Sub

    Friend Sub Click()
      OnClick()
    End Sub

  End Class

End Namespace

' There is no COM here: an object is released only where it is a COM object.
Namespace Runtime.InteropServices

  Public NotInheritable Class Marshal

    Public Shared Function ReleaseComObject(ByVal O As Object) As Integer
      If Not Global.System.Runtime.InteropServices.Marshal.IsComObject(O) Then Return 0
      Return Global.System.Runtime.InteropServices.Marshal.ReleaseComObject(O)
    End Function

  End Class

End Namespace
