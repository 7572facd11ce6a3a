Namespace AlviRio
''' <summary>
''' contains special functions for common work with strings like comparing, etc.
''' </summary>
''' <remarks></remarks>
Class CommonStrings


    ''' <summary>
    ''' Compares particular parts of texts and decided if the match is significant or not
    ''' reason: we need to compare replies with requests  (even windows notifications)
    ''' but cannot expect that exactly same string will be displayed
    ''' </summary>
    ''' <param name="shortertext"></param>
    ''' <param name="longertext"></param>
    ''' <param name="casesensitive"></param>
    ''' <param name="ignoretexts"></param>
    ''' <returns>percentage of match</returns>
    ''' <remarks></remarks>
    Public Shared Function MatchTexts(shortertext As String, longertext As String, casesensitive As Boolean, ParamArray ignoretexts() As String) As Double
        'for first let try something easier
        If shortertext = longertext Then Return 100

        If shortertext Is Nothing OrElse longertext Is Nothing Then Return 0

        'this was edited to make the result symetric
        If longertext.Length < shortertext.Length Then
            Dim r As String = shortertext
            shortertext = longertext
            longertext = r
        End If

        If longertext.Length = 0 Then Return 0
        If shortertext.Length = 0 Then Return 0

        If Not casesensitive Then
            shortertext = shortertext.ToLower()
            longertext = longertext.ToLower()
        End If

        For Each ign In ignoretexts
            If ign <> "" Then
                If Not casesensitive Then ign = ign.ToLower()
                shortertext = Replace(shortertext, ign, "", 1, 1)
                longertext = Replace(longertext, ign, "", 1, 1)
            End If
        Next

        If longertext.Length = 0 Then Return 0
        If shortertext.Length = 0 Then Return 0

        Dim values As New List(Of Double)
        'let try different starting positions
        For o = 0 To 7
            values.Add(MatchTexts1(shortertext, longertext, o))
        Next
        values.Sort()
        Return values.Last * 100
    End Function
    Private Shared Function MatchTexts1(shortertext As String, longertext As String, offset As Integer) As Double
        Dim sp As Integer = 0
        Dim lp As Integer = 0
        Dim lhp As Integer = 0
        Dim score As Integer = 0

        Dim ch As String
        'simple match between them
        '
        '  - Take next letter in shorter text
        '  - loop char in longer text letters until we get to maxstart position 
        '  - if we find it, then take the first one
        '  - if we have less than 3 characters in a row then we don't count it.

        Do While (sp < shortertext.Length)
            ch = shortertext.Substring(sp, 1)
            Dim ch2 As String
            'loop until we find a match or we reach the window position for match of first character
            If Not lp < longertext.Length Then Exit Do
            For lhp = lp To lp + offset
                If lhp < longertext.Length Then
                    ch2 = longertext.Substring(lhp, 1)
                    If ch2 = ch Then
                        'match
                        'determine how long word is matching now.
                        Dim spe As Integer = sp
                        Dim lpe As Integer = lhp
                        Do
                            'the loop never starts with lp(e) == longertext.length or <=shortertext.length so no code needed
                            spe += 1
                            lpe += 1
                            If spe >= shortertext.Length OrElse Not lpe < longertext.Length Then Exit Do
                            ch2 = longertext.Substring(lpe, 1)
                            If shortertext.Substring(spe, 1) <> ch2 Then Exit Do

                        Loop

                        If spe - sp >= 3 Then
                            score += spe - sp
                            sp = spe - 1
                            lp = lpe
                            Exit For
                        End If


                    End If
                Else
                    Exit For
                End If

            Next lhp
            'start char beyond window, means no match. Check the following letters in shorter text. 
            sp += 1
        Loop
        Return score / longertext.Length
    End Function
End Class
End Namespace
