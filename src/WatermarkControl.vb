' Hidden control that owns its own LicenseManager2 and paints a fixed resource string in ForeColor
' at an embedded offset.
Imports System

<System.ComponentModel.EditorBrowsable(System.ComponentModel.EditorBrowsableState.Never)> _
Friend NotInheritable Class WatermarkControl
 Inherits Control

 Private _manager As LicenseManager2 = New LicenseManager2()

 Public Sub New()
 End Sub

 Public ReadOnly Property Manager() As LicenseManager2
  Get
   Return _manager
  End Get
 End Property

 Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
  MyBase.OnPaint(e)
  ' A new brush is created on each paint, so it is disposed after drawing.
  Dim backbrush As System.Drawing.Brush = New System.Drawing.SolidBrush(ForeColor)
  e.Graphics.DrawString(StringResources.ReadString(44660), Font, backbrush, EmbeddedData.ReadSingle(28172), EmbeddedData.ReadSingle(28176))
  backbrush.Dispose()
 End Sub
End Class
