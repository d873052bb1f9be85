Namespace Global.EvteLinIPAddressControl

    ''' <summary>
    ''' The agent's IP address field: four octet boxes apart by dots.
    ''' </summary>
    Public Class EvteLinIPAddressControl
        Inherits System.Windows.Forms.UserControl

        Private Octets(3) As System.Windows.Forms.TextBox

        Public Sub New()
            For I As Integer = 0 To 3
                Octets(I) = New System.Windows.Forms.TextBox
                Octets(I).MaxLength = 3
                Octets(I).Size = New System.Drawing.Size(32, 20)
                Octets(I).Location = New System.Drawing.Point(I * 42, 0)
                Octets(I).TextAlign = System.Windows.Forms.HorizontalAlignment.Center
                Octets(I).Name = "Octet" & (I + 1)
                Me.Controls.Add(Octets(I))
                If I < 3 Then
                    Dim Dot As New System.Windows.Forms.Label
                    Dot.Text = "."
                    Dot.AutoSize = True
                    Dot.Location = New System.Drawing.Point(I * 42 + 33, 3)
                    Me.Controls.Add(Dot)
                End If
            Next
        End Sub

        Public Sub setIPaddress(a As String, b As String, c As String, d As String)
            Octets(0).Text = a
            Octets(1).Text = b
            Octets(2).Text = c
            Octets(3).Text = d
        End Sub

        Public Function getIPAddress() As String
            Return Octets(0).Text & "." & Octets(1).Text & "." & Octets(2).Text & "." & Octets(3).Text
        End Function

    End Class
End Namespace
