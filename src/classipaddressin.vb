''' <summary>
''' The shared IP address entry (globals.ipaddressin), in the manner of classnumin: four octets
''' entered on frm_UIIPAddressEntry. The keys feed the input subs below.
''' </summary>
Public Class classipaddressin
    Public Enum ipaddressinaction
        quit
        enter
    End Enum
    Public address As System.Net.IPAddress = System.Net.IPAddress.Any
    Public title As String = ""
    Public caption As String = ""
    Public action As ipaddressinaction
    ''' <summary>The octets being entered and the one the cursor is on.</summary>
    Public octets(3) As String
    Public octet As Integer

    Public Function showdialog() As DialogResult
        Return frm_UIIPAddressEntry.ShowDialog()
    End Function

#Region "Input (fed by frm_UIIPAddressEntry)"
    Public Sub start()
        action = ipaddressinaction.quit
        Dim b() As Byte = If(address, System.Net.IPAddress.Any).GetAddressBytes()
        For i As Integer = 0 To 3
            octets(i) = If(i < b.Length, b(i).ToString, "0")
        Next
        octet = -1
    End Sub

    ''' <summary>A digit: the first one in an octet replaces it; a fourth moves on to the next octet.</summary>
    Public Function digit(ByVal d As String) As Boolean
        If octet < 0 Then
            octet = 0
            octets(0) = ""
        ElseIf octets(octet).Length >= 3 Then
            If octet = 3 Then Return False
            octet += 1
            octets(octet) = ""
        End If
        If CInt(octets(octet) & d) > 255 Then Return False
        octets(octet) &= d
        Return True
    End Function

    ''' <summary>The dot key: on to the next octet, which the next digit replaces.</summary>
    Public Sub nextoctet()
        If octet < 3 Then
            octet += 1
            octets(octet) = ""
        End If
    End Sub

    Public Sub backspace()
        If octet < 0 Then octet = 3
        If octets(octet) <> "" Then
            octets(octet) = octets(octet).Substring(0, octets(octet).Length - 1)
        ElseIf octet > 0 Then
            octet -= 1
        End If
    End Sub

    Public Function text() As String
        Return String.Join(".", octets)
    End Function

    ''' <summary>Select: True with address set when all four octets hold a number.</summary>
    Public Function enter() As Boolean
        Dim b(3) As Byte
        For i As Integer = 0 To 3
            If octets(i) = "" Then Return False
            b(i) = CByte(octets(i))
        Next
        address = New System.Net.IPAddress(b)
        action = ipaddressinaction.enter
        Return True
    End Function

    Public Sub quit(ByVal home As Boolean)
        action = ipaddressinaction.quit
        If home Then menus.quittomeasurementdisplay = True
    End Sub
#End Region
End Class
