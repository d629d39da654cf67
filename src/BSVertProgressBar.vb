''' <summary>
''' Vertical counterpart of BSProgressBar. Blocks fill from the bottom up, and only changed blocks
''' are repainted, with lastsegments as the count on screen.
''' </summary>
Public Class BSVertProgressBar

#Region " Class Variable Declarations "

	Private _minimum, _maximum, _value As System.Single
	Private lastsegments As Int32 = 0

	' Visible flag
	Private _visible As Boolean = True
	Private _widthbackup, _heightbackup As Int32

#End Region

#Region " Hidden variable declarations "
	' Variables used for calculation in sub drawblocks which are relocated 
	' to class level to avoid re-declaration of each variable 
	' as drawblocks is itirated and is therefore an improvement in performance
	Private noofsegments, segmentwidth, segmentheight As Int32
	Private g As Graphics
#End Region

#Region " Class Properties "
	' visible property
	Public Property Visible() As Boolean
		Get
			Return _visible
		End Get
		Set(ByVal value As Boolean)
			' Hide progressbar
			If value = False Then
				' The backup is taken only on a real change, so a repeated hide keeps the saved
				' size.
				If value <> _visible Then
					_visible = value
					_widthbackup = Me.Width
					_heightbackup = Me.Height
				End If
				Me.Width = 0
				Me.Height = 0
			Else
				If value <> _visible Then
					_visible = value
					Me.Width = _widthbackup
					Me.Height = _heightbackup
					calc_noofsegments()
					lastsegments = noofsegments
					Me.Refresh()
				End If
			End If
		End Set
	End Property

	' Minimum property
	Public Property minimum() As Single
		Get
			Return _minimum
		End Get
		Set(ByVal Value As Single)
			_minimum = Value
		End Set
	End Property

	' Maximum Property
	Public Property maximum() As Single
		Get
			Return _maximum
		End Get
		Set(ByVal Value As Single)
			_maximum = Value
		End Set
	End Property

	' Value Property
	Public Property value() As Single
		Get
			Return _value
		End Get
		Set(ByVal Value As Single)
			If Value > _maximum Then
				' use the maximum if above
				Value = _maximum
			ElseIf Value < _minimum Then
				' use the Value if below minimum
				Value = _minimum
			End If

			_value = Value
			calc_noofsegments()

			If noofsegments <> lastsegments And _visible = True Then
				' only redraw if something has changed
				If noofsegments = 0 Then
					' draw the empty progress bar
					' Redraw the simple instead of drawing all the blocks
					' There seem to be a flicker problem when drawing the whole statusbar
					If Me.Visible Then
						' Clears only the area inside the border instead of redrawing the whole
						' bar.
						Using backBrush As New SolidBrush(Me.BackColor)
							g.FillRectangle(backBrush, 2, 2, Me.Width - 4, Me.Height - 4)
						End Using
					End If
				Else
					' draw the blocks
					drawblocks(g)
					' reset the last segments count
					lastsegments = noofsegments
				End If
			ElseIf noofsegments = 0 And lastsegments = 0 Then
				'this allows the value to be set to zero while the screen is being processed
				_value = _maximum
				' Count the full bar into lastsegments and draw zero blocks, so every block
				' position is cleared.
				calc_noofsegments()
				lastsegments = noofsegments
				noofsegments = 0
				drawblocks(g)
				_value = Value
			End If
		End Set
	End Property
#End Region

#Region " Class Sub Declarations "
	''' <summary>
	''' Full repaint: clear, draw the border, then draw all blocks.
	''' </summary>
	Private Sub BSVertProgressBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
		' Call to draw the outline of the progressbar
		' has been replaced by the Value property procedure - only redraw if something has changed

		' make sure the progress bar is on
		If _visible Then
			e.Graphics.Clear(Me.BackColor)
			' Draw outline of progress bar only, the rest is done by drawblocks method
			Using forePen As New Pen(Me.ForeColor, 1)
				e.Graphics.DrawRectangle(forePen, 0, 0, Me.Width - 1, Me.Height - 1)
			End Using
			drawblocks(e.Graphics)
		End If
	End Sub
	Private Sub BSVertProgressBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		If g IsNot Nothing Then g.Dispose()
		g = Me.CreateGraphics	'a shown-again form has a new window
	End Sub

	Private Sub drawblocks(ByVal g As Graphics)
		' Details: Draws the blocks based on the noofsegments variable
		Dim segcount As Int32
		Dim foreBrush As New SolidBrush(Me.ForeColor)
		Dim backBrush As New SolidBrush(Me.BackColor)
		Dim forePen As New Pen(Me.ForeColor, 1)
		Dim backPen As New Pen(Me.BackColor, 1)
		' Draw filled segments
		For segcount = 0 To noofsegments - 1
			' Blocks stack upward from the bottom edge. With height 641 and segmentheight 51,
			' block 0 starts at y = 641 - 52 - 2 = 587.
			g.FillRectangle(foreBrush, 3, Me.Height - ((segcount + 1) * (segmentheight + 1)) - 2, segmentwidth, segmentheight)
		Next
		' Draw empty segments
		For segcount = segcount To lastsegments
			g.FillRectangle(backBrush, 3, Me.Height - ((segcount + 1) * (segmentheight + 1)) - 2, segmentwidth, segmentheight)
		Next
		' Draw the top end lines on the progress bar in the same colour as the back
		g.DrawLine(backPen, 2, 2, Me.Width - 4, 2)
		' Draw the outline of the progress bar
		g.DrawRectangle(forePen, 1, 1, Me.Width - 3, Me.Height - 3)
		' The inner border is drawn in the fore colour at 1, and the outer pixel ring in the back
		' colour.
		g.DrawRectangle(backPen, 0, 0, Me.Width - 1, Me.Height - 1)
		' Dispose of the brushes and pens; the graphics object itself is not disposed here
		foreBrush.Dispose()
		backBrush.Dispose()
		forePen.Dispose()
		backPen.Dispose()
	End Sub

	Private Sub BSVertProgressBar_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
		segmentwidth = Me.Width - 6
		' Blocks are the width less 3 pixels on each side, and their height is 0.75 of that. A
		' width of 74 gives blocks 68 wide and 51 high.
		segmentheight = (Me.Width - 6) * 0.75
	End Sub

	Private Sub calc_noofsegments()
		' Check for minimum value to avoid DivByZero
		If _minimum - _maximum <> 0 Then
			' With height 641 and segmentheight 51, 638 / 52 = 12.27, which floors to 12. The
			' full range therefore gives 12 blocks.
			noofsegments = (((_value - _minimum) / (_maximum - _minimum) * Math.Floor((Me.Height - 3) / (segmentheight + 1))))
		Else
			noofsegments = 0
		End If
	End Sub


#End Region

#Region " Class Constructors "
	Public Sub New()
		MyBase.New()
		InitializeComponent()
		' The stored Graphics lets the value setter draw outside Paint.
		g = Me.CreateGraphics
		' No need to dispose of the graphics object
		SetStyle(ControlStyles.Selectable, False)	'under Mono a selectable bar takes the arrow keys from its form
	End Sub
#End Region

End Class
