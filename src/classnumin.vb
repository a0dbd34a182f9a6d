Imports System.Globalization

''' <summary>
''' The shared number entry (globals.numin), in the manner of classalphain: the caller sets the
''' fields, frm_UINumericEntry shows the keypad and feeds the keys into the input subs below,
''' which build the text and check it; value and action come back.
''' </summary>
Public Class classnumin
    Public Enum actionresults As Byte
        quit = 0
        entered = 1
    End Enum
    Public title As String = ""
    Public caption As String = ""
    Public note As String = ""
    Public value As Double
    ''' <summary>variabledisplay format of the start value: bits 0-2 integer digits, 4-6 decimals; 128 as it comes.</summary>
    Public dform As Integer = 128
    Public allowdecimal As Boolean
    Public allowexponent As Boolean
    Public allowpolarity As Boolean
    Public action As actionresults
    ' The range of the entry (showdialoglimitedrange) and whether 0 is refused.
    Public limited As Boolean
    Public min As Double
    Public max As Double
    Public nonzero As Boolean
    ''' <summary>The text being entered.</summary>
    Public text As String = ""
    ''' <summary>Set when Select refused the text (outside the range or not a number).</summary>
    Public refused As Boolean
    ''' <summary>The start value is shown until the first key, which replaces it.</summary>
    Public defaulttext As Boolean
    Private Const MAXTEXTLEN As Integer = 12

    ''' <summary>
    ''' Shows the keypad with the fields as set; a value outside min..max (or 0 when nonzero) is
    ''' refused and the keypad stays open.
    ''' </summary>
    Public Function showdialoglimitedrange(ByVal min As Double, ByVal max As Double, ByVal nonzero As Boolean) As DialogResult
        limited = True
        Me.min = min
        Me.max = max
        Me.nonzero = nonzero
        Return frm_UINumericEntry.ShowDialog()
    End Function

    ''' <summary>The same with every field given; value takes the number entered.</summary>
    Public Function showdialoglimitedrange(ByVal title As String, ByVal caption As String, ByRef value As Double, ByVal dform As Integer, ByVal note As String, ByVal allowdecimal As Boolean, ByVal allowexponent As Boolean, ByVal allowpolarity As Boolean, ByVal min As Double, ByVal max As Double, Optional ByVal nonzero As Boolean = False) As DialogResult
        Me.title = title
        Me.caption = caption
        Me.value = value
        Me.dform = dform
        Me.note = note
        Me.allowdecimal = allowdecimal
        Me.allowexponent = allowexponent
        Me.allowpolarity = allowpolarity
        Dim result As DialogResult = showdialoglimitedrange(min, max, nonzero)
        If action = actionresults.entered Then value = Me.value
        Return result
    End Function

#Region "Input (fed by frm_UINumericEntry)"
    ''' <summary>When the keypad opens: the start value as text, no action yet.</summary>
    Public Sub start()
        action = actionresults.quit
        refused = False
        defaulttext = True
        If (dform And &H80) <> 0 Then
            text = value.ToString("0.########", CultureInfo.InvariantCulture)
        Else
            text = value.ToString(dformToStringFormat(dform), CultureInfo.InvariantCulture)
        End If
    End Sub

    Private Sub firstkey()
        If defaulttext Then text = ""
        defaulttext = False
        refused = False
    End Sub

    ''' <summary>
    ''' A key: "0"-"9", "." (allowdecimal), "-" (allowpolarity: changes the sign, of the exponent
    ''' after an E), "E" (allowexponent). False when the key is not allowed here.
    ''' </summary>
    Public Function keyin(ByVal k As String) As Boolean
        firstkey()
        Dim epos As Integer = text.ToUpper.IndexOf("E")
        Select Case k
            Case "0" To "9"
                If text.Length >= MAXTEXTLEN Then Return False
                text &= k
            Case "."
                If Not allowdecimal Or text.Contains(".") Or epos >= 0 Or text.Length >= MAXTEXTLEN Then Return False
                If text = "" Or text = "-" Then text &= "0"
                text &= "."
            Case "E"
                If Not allowexponent Or epos >= 0 Or text.Replace("-", "") = "" Or text.Length >= MAXTEXTLEN Then Return False
                text &= "E"
            Case "-"
                If Not allowpolarity Then Return False
                ' The sign changes the part being entered: the exponent after an E, else the number.
                Dim p As Integer = If(epos >= 0, epos + 1, 0)
                If text.Length > p AndAlso text.Chars(p) = "-"c Then
                    text = text.Remove(p, 1)
                Else
                    text = text.Insert(p, "-")
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>Removes the last character (the whole start value on the first key).</summary>
    Public Sub backspace()
        firstkey()
        If text <> "" Then text = text.Substring(0, text.Length - 1)
    End Sub

    ''' <summary>Empties the text (Back held).</summary>
    Public Sub clear()
        firstkey()
        text = ""
    End Sub

    ''' <summary>
    ''' Select: True with value set and action entered when the text is a number within the range;
    ''' otherwise refused is set and the keypad stays open.
    ''' </summary>
    Public Function enter() As Boolean
        Dim v As Double
        refused = Not Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, v)
        If Not refused And limited Then
            refused = v < min Or v > max Or (nonzero And v = 0)
        End If
        ' A refused value stays on show, and the next key replaces it.
        If refused Then
            defaulttext = True
            Return False
        End If
        value = v
        action = actionresults.entered
        Return True
    End Function

    ''' <summary>Quit; home also closes every menu level.</summary>
    Public Sub quit(ByVal home As Boolean)
        action = actionresults.quit
        If home Then menus.quittomeasurementdisplay = True
    End Sub

    ''' <summary>The range as the keypad shows it when a value is refused.</summary>
    Public Function rangetext() As String
        If Not limited Then Return lang.names(601)
        Return String.Format(lang.names(602), min.ToString("0.#####", CultureInfo.InvariantCulture), max.ToString("0.#####", CultureInfo.InvariantCulture))
    End Function
#End Region
End Class
