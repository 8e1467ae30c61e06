' Keeps a report as a list of lines and mirrors each line into a hidden RichTextBox with its own
' colour and font style. The report can then be read as plain text through Text or as formatted
' RTF through Rtf. Every Add overload funnels into the three-argument Add, which stores the raw
' line first and then appends it to the box. Clear empties both. Every access to the box goes
' through the wrapper methods in the RichTextBox region.
Imports System.Drawing
Imports System.Windows.Forms


Public Class clsRapport
	Inherits ArrayList
	
	Private rtfBox As New RichTextBox
	Private _Erreur As Boolean = False

	Public Property Erreur() As Boolean
		Get
			Return _Erreur
		End Get
		Set(ByVal Value As Boolean)
			_Erreur = Value
		End Set
	End Property

	''' <summary>
	''' Lines of two characters or fewer are dropped, and anything from the first "|" onward is cut.
	''' For example, "Total|12" becomes "Total", and "ok" is skipped.
	''' </summary>
	Public ReadOnly Property Text() As String
		Get
			Dim sChaine As String = String.Empty
			Dim Ligne As String = String.Empty
			Dim i, j As Integer
			
			i = 0
			j = 0

			For i = 0 To Me.Count - 1
				Ligne = Me(i)
				If Ligne.Length > 2 Then
					j = Ligne.IndexOf("|")
					If j <> -1 Then
						Ligne = Ligne.Substring(0, j)
					End If
					sChaine &= Ligne & vbCrLf
				End If
			Next i
			
			Return sChaine
			
		End Get
	End Property

	Public ReadOnly Property Rtf() As String
		Get
			Return Me.rtfBoxGet
			
		End Get
	End Property
	
	Public Sub New()
           ' This font is the base that Add derives each line's style from.
           Me.rtfBox.Font = New System.Drawing.Font(New System.Drawing.FontFamily("Arial"), 10.0!)
           Me.rtfBoxSelectionFont(New System.Drawing.Font(New System.Drawing.FontFamily("Arial"), 10.0!))
	End Sub

	#Region "RichTextBox"
	
	' delegate declarations
	Private Delegate Sub rtfBoxSelectionColorDelegate(ByVal FontColor As Color)
	Private Delegate Sub rtfBoxSelectionFontDelegate(ByVal TextFont As Font)
	Private Delegate Sub rtfBoxAppendTextDelegate(ByVal Text As String)
	Private Delegate Sub rtfBoxClearDelegate()
	Private Delegate Function rtfBoxGetDelegate() As String
	
	' delegate invocation methods
	Private Sub rtfBoxSelectionColor(ByVal FontColor As Color)
		' When called from a thread other than the box's own, the call re-enters itself through
		' Invoke on the box's thread.
		If Me.rtfBox.InvokeRequired Then
			Me.rtfBox.Invoke(New rtfBoxSelectionColorDelegate(AddressOf rtfBoxSelectionColor), New Object() {FontColor})
		Else
			Me.rtfBox.SelectionColor = FontColor
		End If
	End Sub
	
	Private Sub rtfBoxSelectionFont(ByVal TextFont As Font)
		If Me.rtfBox.InvokeRequired Then
			Me.rtfBox.Invoke(New rtfBoxSelectionFontDelegate(AddressOf rtfBoxSelectionFont), New Object() {TextFont})
		Else
			Me.rtfBox.SelectionFont = TextFont
		End If
	End Sub
	
	Private Sub rtfBoxAppendText(ByVal Text As String)
		If Me.rtfBox.InvokeRequired Then
			Me.rtfBox.Invoke(New rtfBoxAppendTextDelegate(AddressOf rtfBoxAppendText), New Object() {Text})
		Else
			Me.rtfBox.AppendText(Text)
		End If
	End Sub
	
	Private Sub rtfBoxClear()
		If Me.rtfBox.InvokeRequired Then
			Me.rtfBox.Invoke(New rtfBoxClearDelegate(AddressOf rtfBoxClear))
		Else
			Me.rtfBox.Clear()
		End If
	End Sub
	
	Private Function rtfBoxGet() As String
		If Me.rtfBox.InvokeRequired Then
			Return Me.rtfBox.Invoke(New rtfBoxGetDelegate(AddressOf rtfBoxGet))
		Else
			Return Me.rtfBox.Rtf
		End If
	End Function
	
	#End Region
	
	#Region "ArrayList"
	
	Public Overrides Function Add(ByVal value As Object) As Integer
		
		' The three-argument Add appends exactly one item, so Count - 1 is the new line's index.
		Me.Add(value, Color.Black, FontStyle.Regular)
		Return Me.Count - 1
		
	End Function
	
	Public Overloads Sub Add(ByVal Line As String, ByVal FontColor As Color)
		
		Me.Add(Line, FontColor, FontStyle.Regular)
		
	End Sub
	
	Public Overloads Sub Add(ByVal Line As String, ByVal FontColor As Color, ByVal fontStyle As FontStyle)
		
		MyBase.Add(Line)
		
		' Colour and font are set on the selection before appending so the new text takes them.
		' Any failure here is swallowed, and the line stays in the list even when it is missing
		' from the RTF.
		Try
			Me.rtfBoxSelectionColor(FontColor)
			Me.rtfBoxSelectionFont(New Font(Me.rtfBox.Font, fontStyle))
			Me.rtfBoxAppendText(Line & vbCrLf)
		Catch ex As Exception
		End Try
		
	End Sub
	
	Public Overrides Sub Clear()
		
		MyBase.Clear()
		
		Try
			Me.rtfBoxClear()
		Catch ex As Exception
		End Try
		
	End Sub
	
	#End Region
	
End Class
