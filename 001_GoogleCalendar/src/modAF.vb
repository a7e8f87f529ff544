''' <summary>
''' Decodes text by Base64-decoding it with the system default encoding, then XORing each character
''' with the key's characters. The key repeats from its start. Errors are swallowed:
''' str_Entschluesseln then returns an empty string.
''' </summary>
Module modAF
    Public Function str_Entschluesseln(ByVal s As String, ByVal sKey As String) As String
        str_Entschluesseln = ""

        Try

            s = c_Base64ToStr(s)

            str_Entschluesseln = CharXor(s, sKey)

        Catch ex As Exception
        End Try
    End Function

    Public Function c_Base64ToStr(ByVal sText As String) As String
        On Error Resume Next

        ' Set before the decode so that, under On Error Resume Next, invalid Base64 returns the
        ' input unchanged.
        c_Base64ToStr = sText

        Dim BT() As Byte = Convert.FromBase64String(sText)

        c_Base64ToStr = System.Text.Encoding.Default.GetString(BT)

    End Function

    Public Function CharXor(ByVal s As String, ByVal sKey As String) As String
        CharXor = ""

        Try
            Dim i As Integer = 0
            Dim X As Integer
            Dim Y As Integer

            X = Len(s)
            Y = Len(sKey)

            ' With an empty key the text is returned unchanged.
            If Y <> 0 Then
                Do While (i < X)
                    Dim N As Integer = 0
                    Do While (N < Y)
                        i = i + 1
                        N = N + 1
                        ' Example: a 5-character text with a 3-character key uses key characters
                        ' 1, 2, 3, 1, 2.
                        Mid$(s, i, 1) = Chr(Asc(Mid$(s, i, 1)) Xor Asc(Mid$(sKey, N, 1)))
                        ' Stops the key pass when the text ends partway through the key.
                        If (i = X) Then Exit Do
                    Loop
                Loop
            End If

            CharXor = s

        Catch ex As Exception
        End Try
    End Function

End Module
