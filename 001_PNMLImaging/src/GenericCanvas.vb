''' <summary>
''' Completely Generic, quite abstract canvas interface.
''' </summary>
Public MustInherit Class GenericCanvas
	''' <summary>
	''' Raised by the DefaultLineColor setter only after a real change; assigning the color the
	''' canvas already holds returns early and raises nothing.
	''' </summary>
	Public Event DefaultLineColorChanged()
	Private _defaultLineColor As System.Drawing.Color = System.Drawing.Color.Black
	Public Property DefaultLineColor() As System.Drawing.Color
		Get
			Return _defaultLineColor
		End Get
		Set(ByVal value As System.Drawing.Color)
			If _defaultLineColor.Equals(value) Then Exit Property
			_defaultLineColor = value
			RaiseEvent DefaultLineColorChanged()
		End Set
	End Property

	Public Event DefaultFillColorChanged()
	''' <summary>
	''' Starts black, like the default line color, so fills and outlines match until either is
	''' changed.
	''' </summary>
	Private _defaultFillColor As System.Drawing.Color = System.Drawing.Color.Black
	Public Property DefaultFillColor() As System.Drawing.Color
		Get
			Return _defaultFillColor
		End Get
		Set(ByVal value As System.Drawing.Color)
			If _defaultFillColor.Equals(value) Then Exit Property
			_defaultFillColor = value
			RaiseEvent DefaultFillColorChanged()
		End Set
	End Property

	Public Event DefaultLineWidthChanged()
	Private _defaultLineWidth As Integer = 1
	Public Property DefaultLineWidth() As Integer
		Get
			Return _defaultLineWidth
		End Get
		Set(ByVal value As Integer)
			' Same guard as the color setters: DefaultLineWidthChanged fires only when the width
			' differs, so setting 1 on a fresh canvas raises no event.
			If _defaultLineWidth.Equals(value) Then Exit Property
			_defaultLineWidth = value
			RaiseEvent DefaultLineWidthChanged()
		End Set
	End Property
End Class
