''' <summary>
''' The IP address entry of ipaddressin, on the number keypad: digits fill the octets, the point
''' moves on to the next one, Back deletes, Select takes the address.
''' </summary>
Public Class frm_UIIPAddressEntry
    Inherits frm_UINumericEntry

    Protected Overrides Function headertitle() As String
        Return ipaddressin.title
    End Function

    Protected Overrides Sub startdialog()
        ipaddressin.start()
        MyBase.startdialog()
    End Sub

    Protected Overrides Sub quit(ByVal home As Boolean)
        ipaddressin.quit(home)
    End Sub

    Protected Overrides Function allowed(ByVal k As String) As Boolean
        Return k <> "-" And k <> "E"
    End Function

    Protected Overrides Function valuetext() As String
        Return ipaddressin.text()
    End Function

    Protected Overrides Function valueuntouched() As Boolean
        Return ipaddressin.octet < 0
    End Function

    Protected Overrides Function texts() As String()
        Return New String() {ipaddressin.caption, "", ""}
    End Function

    Protected Overrides Sub clearvalue()
        ipaddressin.octet = 0
        ipaddressin.octets = New String() {"", "", "", ""}
    End Sub

    Protected Overrides Sub press(ByVal k As String)
        Select Case k
            Case "B" : ipaddressin.backspace()
            Case "." : ipaddressin.nextoctet()
            Case "S"
                If ipaddressin.enter() Then
                    DialogResult = Windows.Forms.DialogResult.OK
                    Exit Sub
                End If
            Case Else : ipaddressin.digit(k)
        End Select
        drawvalue()
    End Sub
End Class
