' A TextBox that holds an hours:minutes value shaped by a MaskedTextProvider with mask "00:00".
' Every write to Text, from typing, key handling or a binding, passes through the ForceText coerce
' callback, which clamps hours to 23 and minutes to 59, zero-pads and re-masks. The input
' overrides copy the current text into a fresh provider from MaskProvider, overwrite characters in
' place and write back through RefreshText or Text, then restore the caret. Paste and Cut are
' blocked, so the text keeps the mask's five characters.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Class TimePicker
    Inherits TextBox

#Region "Properties"

    ''' <summary>
    ''' Time
    ''' </summary>
    Public ReadOnly Property Time() As TimeSpan
        Get
            Dim ts As TimeSpan
            ' If parsing fails ts stays TimeSpan.Zero, so unreadable text reads as 00:00.
            TimeSpan.TryParse(TimeSpanString(Me.Text), ts)
            Return ts
        End Get
    End Property

    ''' <summary>
    ''' MaskProvider
    ''' </summary>
    Public ReadOnly Property MaskProvider() As MaskedTextProvider
        Get

            ' Each call builds a new provider loaded from the current Text; edits on it change
            ' nothing visible until written back through RefreshText.
            Dim free As System.ComponentModel.MaskedTextProvider = Nothing

            If Mask IsNot Nothing Then
                free = New MaskedTextProvider(Mask)
                free.Set(Me.Text)
            End If
            Return free
        End Get
    End Property

    ''' <summary>
    ''' Mask
    ''' </summary>
    Private ReadOnly Property Mask() As String
        Get
            ' Positions 0-1 are hour digits, 2 the separator, 3-4 minute digits; unfilled digits
            ' display as the underscore prompt.
            Return "00:00"
        End Get
    End Property

#End Region

#Region "Events"

    ''' <summary>
    ''' Overriding Text metadata for this type attaches ForceText as coerce callback, so every
    ''' assigned Text value is normalized before it is stored.
    ''' </summary>
    Shared Sub New()

        Dim tbt As New FrameworkPropertyMetadata()
        tbt.CoerceValueCallback = AddressOf ForceText

        TextProperty.OverrideMetadata(GetType(TimePicker), tbt)

    End Sub


    Public Sub New()

        ' A CanExecute handler that always answers false disables paste and cut, so text changes
        ' only through the handlers below.
        Me.CommandBindings.Add(New CommandBinding(ApplicationCommands.Paste, Nothing, AddressOf CancelCommand))
        Me.CommandBindings.Add(New CommandBinding(ApplicationCommands.Cut, Nothing, AddressOf CancelCommand))

    End Sub

    Private Shared Function ForceText(ByVal sender As System.Windows.DependencyObject, ByVal value As Object) As Object

        Dim tp As TimePicker = CType(sender, TimePicker)

        Dim date1 As DateTime
        ' A value readable as an en-US time is first rewritten as HH:mm:ss, e.g. "9:05" becomes
        ' "09:05:00"; input that fails, such as "9:75", goes on as typed.
        If (DateTime.TryParse(value.ToString(), New System.Globalization.CultureInfo("en-US"), System.Globalization.DateTimeStyles.AdjustToUniversal, date1)) Then
            value = date1.ToString("HH:mm:ss")
        End If

        ' remove automatic fill by .NET
        Dim s As String = CType(value, String)

        ' Each part is parsed; the first is capped at 23 and the rest at 59, then zero-padded. A
        ' non-numeric part parses as 0 and is kept unchanged. Example: "9:75" gives "09:59".
        Dim arr() As String = s.Split(":"c)

        value = ""
        For i = 0 To arr.Length - 1
            Dim cell As String = arr(i)
            Dim n As Integer
            Integer.TryParse(cell, n)

            If i = 0 Then
                If n > 23 Then
                    cell = 23.ToString
                End If
            Else
                If n > 59 Then
                    cell = 59.ToString
                End If
            End If

            value += cell.PadLeft(2, "0"c)
            If i < arr.Length - 1 Then
                value += ":"
            End If
        Next


        ' Anything past the mask's five characters is cut off, dropping seconds: "09:05:00"
        ' becomes "09:05".
        If (tp.Mask.Length < CType(value, String).Length) Then
            value = CType(value, String).Remove(tp.Mask.Length, CType(value, String).Length - tp.Mask.Length)
        End If

        ' remove colon
        value = CType(value, String).Replace(":", "")

        ' HACK: force masked behavior
        If tp.Mask IsNot Nothing Then
            ' Set places the colon-free digits into the edit slots and ToDisplayString puts the
            ' separator back; a short input such as "01" shows as "01:__".
            Dim free As MaskedTextProvider = New MaskedTextProvider(tp.Mask)
            free.Set(CType(value, String))
            ' add colon
            Return free.ToDisplayString()
        Else
            Return value
        End If

    End Function

    ''' <summary>
    ''' Writes a TimeSpan's hours and minutes into Text as zero-padded hh:mm; days and seconds are
    ''' dropped.
    ''' </summary>
    Private Shared Sub TimeChanged(ByVal sender As System.Windows.DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim newtime As TimeSpan = CType(e.NewValue, TimeSpan)
        Dim tp As TimePicker = CType(sender, TimePicker)

        If tp IsNot Nothing Then
            Dim s1 As String = newtime.Hours.ToString.PadLeft(2, "0"c) + ":" + newtime.Minutes.ToString.PadLeft(2, "0"c)

            tp.Text = s1
        End If
    End Sub

    Private Shared Sub CancelCommand(ByVal sender As Object, ByVal e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        e.Handled = True
    End Sub

#End Region

#Region "Functions"

    ''' <summary>
    ''' refresh text of the textbox
    ''' </summary>
    Private Sub RefreshText(ByVal provider As MaskedTextProvider, ByVal position As Integer)

        ' Assigning Text runs ForceText, so the stored text may differ from the provider's string;
        ' the caret is set afterwards because assigning Text can move it.
        Text = provider.ToDisplayString()
        Me.SelectionStart = position

    End Sub

    ''' <summary>
    ''' move cursor to next editable position
    ''' </summary>
    Private Function GetNextCharacterPosition(ByVal startPosition As Integer) As Integer

        ' Searches rightward for a digit slot, so from 2 (the separator) it returns 3; when none
        ' is left, e.g. from 5, it gets -1 and the start is kept.
        Dim position As Integer = MaskProvider().FindEditPositionFrom(startPosition, True)

        If (position = -1) Then

            Return startPosition
        Else
            Return position
        End If

    End Function

    ''' <summary>
    ''' Timespans need to be in the 00:00:00 format else they are represented as decimals
    ''' </summary>
    Private Function TimeSpanString(text As String) As String
        ' TimeSpan.TryParse reads a bare number as days, so text without a colon becomes hours:
        ' "7" gives "07:00" and empty text "00:00".
        If text.Split(":"c).Length < 2 Then
            Return text.Split(":"c)(0).PadLeft(2, "0"c) & ":" & "00"
        End If
        Return text
    End Function

#End Region

    Protected Overrides Sub OnPreviewTextInput(ByVal e As System.Windows.Input.TextCompositionEventArgs)
        If (Me.IsReadOnly) Then

            e.Handled = True
        Else
            ' get caret position
            Dim position As Integer = SelectionStart
            ' Replace on this provider overwrites rather than inserts, so typing never changes the
            ' text length; a non-digit is rejected by the mask.
            Dim provider As MaskedTextProvider = MaskProvider()

            ' if the text has already been filled check if we cn substitute the next character with the text
            If position < Text.Length Then
                ' ensure that the position to change is a editable (otherwise goto next editable)
                position = GetNextCharacterPosition(position)

                ' replace char on actual position
                If (provider.Replace(e.Text, position)) Then
                    ' replaced? goto next position
                    position = position + 1
                End If
                'ensure that the next char edit position is editable - if so goto it
                position = GetNextCharacterPosition(position)
            End If

            ' refresh text and caret
            RefreshText(provider, position)

            ' stop handling
            e.Handled = True
            ' Handled is already set, which keeps the TextBox from inserting the typed character
            ' itself.
            MyBase.OnPreviewTextInput(e)
        End If
    End Sub

    ''' <summary>
    ''' handle special keys
    ''' </summary>
    Protected Overrides Sub OnPreviewKeyDown(ByVal e As System.Windows.Input.KeyEventArgs)

        MyBase.OnPreviewKeyDown(e)

        Dim provider As MaskedTextProvider = MaskProvider()
        Dim position As Integer = SelectionStart
        Dim length As Integer = SelectionLength
        ' end1 is the inclusive last selected index: start 0, length 5 gives 0..4; with no
        ' selection it equals the caret.
        Dim end1 As Integer = If(length = 0, position, position + length - 1)

        If (e.Key = System.Windows.Input.Key.Delete) Then
            ' delete single character
            If (position < Text.Length) Then
                ' Delete overwrites with '0' instead of removing; Replace writes at or after the
                ' given index, so at the separator it writes index 3.
                If (provider.Replace("0"c, position)) Then

                    RefreshText(provider, position)
                End If

                ' delete character range
                If (length <> 0) Then

                    ' Selecting all of "12:34" and deleting yields "00:00"; the separator index
                    ' just rewrites slot 3.
                    For i = position To end1
                        If (provider.Replace("0"c, i)) Then

                        End If
                    Next
                    RefreshText(provider, position)
                End If
                e.Handled = True
            End If
            ' handle space
        ElseIf (e.Key = System.Windows.Input.Key.Space) Then
            ' Space zeroes the digit at the caret without moving it.
            If (provider.Replace("0"c, position)) Then

                RefreshText(provider, position)
            End If
            e.Handled = True
            ' handle backspace
        ElseIf (e.Key = System.Windows.Input.Key.Back) Then
            ' delete single character
            If (position > 0 AndAlso length = 0) Then
                ' Searches leftward from the character before the caret, skipping the separator:
                ' caret 3 gives 1. As position is at least 1, index 0 is always found.
                position = provider.FindEditPositionFrom(position - 1, False)
                If (provider.Replace("0"c, position)) Then

                    RefreshText(provider, position)
                End If

            End If

            ' delete character range
            If (length <> 0) Then
                For i = position To end1
                    If (provider.Replace("0"c, i)) Then

                    End If
                Next

                RefreshText(provider, position)
            End If


            ' Backspace is always handled, so the TextBox never removes characters.
            e.Handled = True
        ElseIf (e.Key = System.Windows.Input.Key.Up) Then

            Dim ts As TimeSpan
            TimeSpan.TryParse(TimeSpanString(Me.Text), ts)
            ' The caret picks the field: 0 to 2 steps hours, 3 to 5 minutes. Each field wraps
            ' alone without carrying, e.g. "23:15" with caret 1 becomes "00:15".
            If position >= 0 And position <= 2 Then
                If ts.Hours < 23 Then
                    ts = ts.Add(New TimeSpan(1, 0, 0))
                Else
                    ts = ts.Subtract(New TimeSpan(23, 0, 0))
                End If
            ElseIf position >= 3 And position <= 5 Then
                If ts.Minutes < 59 Then
                    ts = ts.Add(New TimeSpan(0, 1, 0))
                Else
                    ts = ts.Subtract(New TimeSpan(0, 59, 0))
                End If
            ElseIf position >= 6 Then
                If ts.Seconds < 59 Then
                    ts = ts.Add(New TimeSpan(0, 0, 1))
                Else
                    ts = ts.Subtract(New TimeSpan(0, 0, 59))
                End If
            End If
            ' ts.ToString yields hh:mm:ss; ForceText drops the seconds on assignment.
            Me.Text = ts.ToString


        ElseIf (e.Key = System.Windows.Input.Key.Down) Then
            Dim ts As TimeSpan
            TimeSpan.TryParse(TimeSpanString(Me.Text), ts)
            If position >= 0 And position <= 2 Then
                If ts.Hours > 0 Then
                    ts = ts.Subtract(New TimeSpan(1, 0, 0))
                Else
                    ' Below zero the field wraps to its top: hour 0 goes to 23, minute 0 to 59.
                    ts = ts.Add(New TimeSpan(23, 0, 0))
                End If
            ElseIf position >= 3 And position <= 5 Then
                If ts.Minutes > 0 Then
                    ts = ts.Subtract(New TimeSpan(0, 1, 0))
                Else
                    ts = ts.Add(New TimeSpan(0, 59, 0))
                End If
            ElseIf position >= 6 Then
                If ts.Seconds > 0 Then
                    ts = ts.Subtract(New TimeSpan(0, 0, 1))
                Else
                    ts = ts.Add(New TimeSpan(0, 0, 59))
                End If
            End If
            Me.Text = ts.ToString

        ElseIf (e.Key = System.Windows.Input.Key.D0 Or e.Key = System.Windows.Input.Key.D1 Or e.Key = System.Windows.Input.Key.D2 Or e.Key = System.Windows.Input.Key.D3 Or e.Key = System.Windows.Input.Key.D4 Or e.Key = System.Windows.Input.Key.D5 Or e.Key = System.Windows.Input.Key.D6 Or e.Key = System.Windows.Input.Key.D7 Or e.Key = System.Windows.Input.Key.D8 Or e.Key = System.Windows.Input.Key.D9 Or e.Key = System.Windows.Input.Key.NumPad0 Or e.Key = System.Windows.Input.Key.NumPad1 Or e.Key = System.Windows.Input.Key.NumPad2 Or e.Key = System.Windows.Input.Key.NumPad3 Or e.Key = System.Windows.Input.Key.NumPad4 Or e.Key = System.Windows.Input.Key.NumPad5 Or e.Key = System.Windows.Input.Key.NumPad6 Or e.Key = System.Windows.Input.Key.NumPad7 Or e.Key = System.Windows.Input.Key.NumPad8 Or e.Key = System.Windows.Input.Key.NumPad9) Then
            Dim key As Char

            If e.Key = System.Windows.Input.Key.D0 Or e.Key = System.Windows.Input.Key.NumPad0 Then
                key = "0"c
            ElseIf e.Key = System.Windows.Input.Key.D1 Or e.Key = System.Windows.Input.Key.NumPad1 Then
                key = "1"c
            ElseIf e.Key = System.Windows.Input.Key.D2 Or e.Key = System.Windows.Input.Key.NumPad2 Then
                key = "2"c
            ElseIf e.Key = System.Windows.Input.Key.D3 Or e.Key = System.Windows.Input.Key.NumPad3 Then
                key = "3"c
            ElseIf e.Key = System.Windows.Input.Key.D4 Or e.Key = System.Windows.Input.Key.NumPad4 Then
                key = "4"c
            ElseIf e.Key = System.Windows.Input.Key.D5 Or e.Key = System.Windows.Input.Key.NumPad5 Then
                key = "5"c
            ElseIf e.Key = System.Windows.Input.Key.D6 Or e.Key = System.Windows.Input.Key.NumPad6 Then
                key = "6"c
            ElseIf e.Key = System.Windows.Input.Key.D7 Or e.Key = System.Windows.Input.Key.NumPad7 Then
                key = "7"c
            ElseIf e.Key = System.Windows.Input.Key.D8 Or e.Key = System.Windows.Input.Key.NumPad8 Then
                key = "8"c
            ElseIf e.Key = System.Windows.Input.Key.D9 Or e.Key = System.Windows.Input.Key.NumPad9 Then
                key = "9"c
            End If

            ' The caret moves past the written digit; Replace at the separator lands on index 3,
            ' so the caret then skips to 4.
            If (provider.Replace(key, position)) Then
                position = position + 1
                If position = 3 Then
                    position += 1
                End If
                RefreshText(provider, position)
            End If

            ' Re-reads the clamped text with prompt underscores as zeros: hours above 24 or
            ' unparsable become 23 (24 is capped later by ForceText), minutes above 59 or
            ' unparsable become 0.
            Dim tpValues As String() = Me.Text.Split(":"c)
            Dim numHours As Integer = 0
            Dim numMins As Integer = 0
            Dim numSeconds As Integer = 0
            If tpValues.Length > 0 Then
                If Not Integer.TryParse(tpValues(0).Replace("_", "0"), numHours) OrElse numHours > 24 Then
                    numHours = 23
                End If
            End If
            If tpValues.Length > 1 Then
                If Not Integer.TryParse(tpValues(1).Replace("_", "0"), numMins) OrElse numMins > 59 Then
                    numMins = 0
                End If
            End If
            If tpValues.Length > 2 Then
                If Not Integer.TryParse(tpValues(2).Replace("_", "0"), numSeconds) OrElse numSeconds > 59 Then
                    numSeconds = 0
                End If
            End If
            ' Example: "12:34", caret 0, key 3 gives "32:34", clamped by ForceText to "23:34",
            ' caret 1; the seconds added here are cut again.
            Dim newtime As String = numHours.ToString.PadLeft(2, "0"c) & ":" & numMins.ToString.PadLeft(2, "0"c) & ":" & numSeconds.ToString.PadLeft(2, "0"c)

            Me.Text = newtime

            e.Handled = True
        End If

        ' Assigning Text can move the caret, so the tracked position is restored after every key,
        ' handled or not.
        SelectionStart = position

    End Sub
End Class
