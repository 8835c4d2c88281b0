' An attribute that stores one text value, given to its constructor and exposed through a
' read-write property.
Namespace Aspose.Obfuscator
	Public Class Watermark

		Inherits Attribute
		Private text As String

		Public Sub New(ByVal watermarkText As String)

			Me.text = watermarkText
		End Sub

		Public Overridable Property WatermarkText() As String
			Get
				Return Me.text
			End Get
			Set(value As String)
				Me.text = value
			End Set
		End Property
	End Class
End Namespace
