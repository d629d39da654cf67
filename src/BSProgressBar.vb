''' <summary>
''' Horizontal bar of filled blocks. Only the blocks that changed since the last draw are repainted.
''' lastsegments holds the count on screen, and drawblocks clears from the new count up to it.
''' </summary>
Public Class BSProgressBar

#Region " Class Variable Declarations "
	' Backup variables

	Private _minimum, _maximum, _value As System.Single
	Private lastsegments As Int32 = 0

	' Visible flag
	Private _visible As Boolean = True
	''' <summary>
	''' The size is saved on hide so that showing the bar again can restore it.
	''' </summary>
	Private _widthbackup, _heightbackup As Int32

#End Region

#Region " Hidden variable declarations "
	' Variables used for calculation in sub drawblocks which are relocated 
	' to class level to avoid re-declaration of each variable 
	' as drawblocks is itirated and is therefore an improvement in performance
	Private noofsegments, segmentwidth, segmentheight As Int32

	' Bit Map related declarations
	Private bmmeasbuff As New Bitmap(480, 272)
	Private gb As Graphics = Graphics.FromImage(bmmeasbuff)
	' No need to dispose of the graphics object!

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
				' The backup is taken only on a real change, so hiding twice does not overwrite
				' the saved size with zero.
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
					' The Refresh below makes Paint redraw the bar in full, so the count on screen
					' becomes the new count.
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
			' Out-of-range values are clamped to minimum..maximum before the blocks are counted.
			If Value > _maximum Then
				' use the maximum if above
				Value = _maximum
			ElseIf Value < _minimum Then
				' use the Value if below minimum
				Value = _minimum
			End If

			_value = Value
			calc_noofsegments()

			' Nothing is drawn when the block count is unchanged or the bar is hidden.
			If noofsegments <> lastsegments And _visible = True Then
				' only redraw if something has changed
				If noofsegments = 0 Then
					' draw the empty progress bar
					' There seems to be a flicker problem when drawing the whole statusbar
					' Drawing the progress control on top of the Flexstatusbar works fine.
					drawProgressBar(g)
				Else
					' draw the blocks
					drawblocks(g)
					' reset the last segments count
					lastsegments = noofsegments
				End If
			ElseIf noofsegments = 0 And lastsegments = 0 Then
				'this allows the value to be set to zero while the screen is being processed
				_value = _maximum
				' Count the full bar into lastsegments, then draw zero blocks, so drawblocks
				' clears every block position.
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
	Private Sub BSProgressBar_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
		' Call to draw the outline of the progressbar
		' has been replaced by the Value property procedure - only redraw if something has changed
		drawProgressBar(e.Graphics)
	End Sub
	Private Sub BSProgressBar_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		If g IsNot Nothing Then g.Dispose()
		g = Me.CreateGraphics	'a shown-again form has a new window
	End Sub

	''' <summary>
	''' Outline and blocks are painted into the off-screen bitmap first, then copied to g in one
	''' DrawImage call.
	''' </summary>
	Private Sub drawProgressBar(ByVal g As Graphics)
		' Draws an empty progress bar

		' make sure the progress bar is on
		If _visible Then
			' BitMap Related
			gb.Clear(Me.BackColor)
			' Draw outline of progress bar only, the rest is done by drawblocks method
			Using outlinepen As New Pen(Me.ForeColor, 1)
				gb.DrawRectangle(outlinepen, 0, 0, Me.Width - 1, Me.Height - 1)
			End Using
			' draw the blocks
			drawblocks(gb)

			' BitMap Related
			' draw the completed graphic buffer to the current graphics object
			g.DrawImage(bmmeasbuff, 0, 0)
		End If
	End Sub

	''' <summary>
	''' Draws into any rectangle with the passed colours and range, using a local block count rather
	''' than the control's. Blocks are 0.75 of the inner height wide, so a height of 51 gives blocks
	''' 47 high and 35.25 wide.
	''' </summary>
	Public Sub drawProgressBar(ByRef g As Graphics, ByVal outline As Rectangle, ByVal backcolour As Color, ByVal forecolour As Color, ByVal val As Single, ByVal min As Single, ByVal max As Single)
		' Details: Draws a blocked progress bar based on the parameters
		' outline = the total size of the progressbar (with one block gap at the end)
		' backcolour = back blocks and back line colour
		' forecolour = Filled blocks and bar outline colour
		' val = the value of the progressbar
		' min = the minimum value of the progress bar
		' max = the maximum value of the progress bar
		Dim i As Int32
		Dim noofsegments As Int32
		' width + gap to array index
		Dim segmentwidth As Double = (outline.Height - 4) * 0.75
		Dim segmentheight As Int32 = outline.Height - 4
		Dim backbrush As SolidBrush = New SolidBrush(backcolour)
		Dim forebrush As SolidBrush = New SolidBrush(forecolour)
		Dim backpen As Pen = New Pen(backcolour, 1)
		Dim forepen As Pen = New Pen(forecolour, 1)

		' check the value is within range
		If val > max Then
			' Only the upper bound is clamped. A val below min gives a negative count, and then no
			' blocks are drawn.
			val = max
		End If

		' bitmap related
		g.FillRectangle(backbrush, outline)
		gb.DrawRectangle(New Pen(Me.ForeColor, 1), outline.X, outline.Y, outline.Width - 1, outline.Height - 1)

		' Draw the progress bar segments

		' Check for minimum value to avoid DivByZero
		If min - max <> 0 Then
			' Draw the progress bar
			noofsegments = (((val - min) / (max - min) * (((outline.Width - 1) / (segmentwidth + 1)) + 0.5)))
		Else
			noofsegments = 0
		End If
		' draw the blocks

		i = 0
		Dim width As Int32 = segmentwidth
		While i < noofsegments
			Dim temp As Int32 = 2 + i * (segmentwidth + 1) + segmentwidth
			' Narrows any block that would run past outline.Width.
			If temp > outline.Width Then
				width = segmentwidth - (temp - outline.Width)
			End If
			g.FillRectangle(forebrush, CInt(outline.X + 2 + i * (segmentwidth + 1)), outline.Y + 2, width, segmentheight)
			i = i + 1
		End While


		' Draw the end lines on the progress bar
		g.DrawLine(backpen, outline.X + outline.Width - 2, outline.Y + 1, outline.X + outline.Width - 2, outline.Y + outline.Height - 2)

		' Draw the outline of the progress bar
		g.DrawRectangle(forepen, outline.X, outline.Y, outline.Width - 1, outline.Height - 1)

		backbrush.Dispose()
		forebrush.Dispose()
		backpen.Dispose()
		forepen.Dispose()

	End Sub

	Private Sub drawblocks(ByVal g As Graphics)
		' Details: Draws the blocks based on the noofsegments variable
		Dim segcount As Int32
		Dim backbrush As SolidBrush = New SolidBrush(Me.BackColor)
		Dim forebrush As SolidBrush = New SolidBrush(Me.ForeColor)
		Dim backpen As Pen = New Pen(Me.BackColor, 1)
		Dim forepen As Pen = New Pen(Me.ForeColor, 1)

		For segcount = 0 To noofsegments - 1
			g.FillRectangle(forebrush, 2 + segcount * (segmentwidth + 1), 2, segmentwidth, segmentheight)
		Next

		' Draw the empty space is needed
		For segcount = segcount To lastsegments
			' Clears from the new count through the previous count inclusive. The extra pixel also
			' covers the gap after each block.
			g.FillRectangle(backbrush, 2 + segcount * (segmentwidth + 1), 2, segmentwidth + 1, segmentheight)
		Next
		' Draw the end lines on the progress bar
		g.DrawLine(backpen, Me.Width - 2, 1, Me.Width - 2, Me.Height - 2)

		' Draw the outline of the progress bar
		g.DrawRectangle(forepen, 0, 0, Me.Width - 1, Me.Height - 1)


		backbrush.Dispose()
		forebrush.Dispose()
		backpen.Dispose()
		forepen.Dispose()

		' No need to dispose of the graphics object

	End Sub

	Private Sub BSProgressBar_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
		' Block size follows the height. A height of 51 gives segmentheight 47 and segmentwidth
		' 35, since 47 * 0.75 = 35.25 is rounded on assignment to Int32.
		segmentwidth = (Me.Height - 4) * 0.75
		segmentheight = Me.Height - 4
		Dim newwidth As Int32 = Math.Max(Me.Width, bmmeasbuff.Width)
		Dim newheight As Int32 = Math.Max(Me.Height, bmmeasbuff.Height)
		If newwidth > bmmeasbuff.Width OrElse newheight > bmmeasbuff.Height Then
			gb.Dispose()
			bmmeasbuff.Dispose()
			bmmeasbuff = New Bitmap(newwidth, newheight)
			gb = Graphics.FromImage(bmmeasbuff)
		End If
	End Sub

	Private Sub calc_noofsegments()
		' Check for minimum value to avoid DivByZero
		If _minimum - _maximum <> 0 Then
			' The count is rounded on assignment to Int32. With width 541 and segmentwidth 35, 540
			' / 36 = 15, plus 0.5 gives 15.5. Half the range then gives 7.75, which is drawn as 8
			' blocks.
			noofsegments = (((_value - _minimum) / (_maximum - _minimum) * (((Me.Width - 1) / (segmentwidth + 1)) + 0.5)))
		Else
			noofsegments = 0
		End If
	End Sub

#End Region

#Region " Class Constructors "
	''' <summary>
	''' A Graphics for the control is kept so that value changes can draw at once, outside Paint.
	''' </summary>
	Public Sub New()
		MyBase.New()
		InitializeComponent()
		' BitMap Related
		g = Me.CreateGraphics
		' No need to dispose of the graphics object
		SetStyle(ControlStyles.Selectable, False)	'under Mono a selectable bar takes the arrow keys from its form
	End Sub
#End Region

End Class
