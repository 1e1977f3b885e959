Namespace Helpers
    ''' <summary>
    ''' Helper functions for arrays, random numbers, time values and tagged text.
    ''' </summary>
    Public Module VbHelpers
        ''' <summary>
        ''' Removes the element at the given index and shrinks the array by one.
        ''' </summary>
        ''' <param name="items">The array to change.</param>
        ''' <param name="index">The index of the element to remove.</param>
        Public Sub RemoveAt(Of T)(ByRef items As T(), ByVal index As Integer)
            ' The copy within one array shifts every element after index one place left, so index
            ' must be from 0 to UBound. For 5 items and index 1, 3 elements move from 2 to 1.
            Array.Copy(items, index + 1, items, index, UBound(items) - index)
            ' This drops the last slot, which now holds a duplicate. A one-element array becomes
            ' empty.
            ReDim Preserve items(UBound(items) - 1)
        End Sub

        ''' <summary>
        ''' Removes the given number of elements from the front of the array.
        ''' </summary>
        ''' <param name="items">The array to change.</param>
        ''' <param name="count">The number of elements to remove.</param>
        Public Sub TrimFront(Of T)(ByRef items As T(), ByVal count As Integer)
            ' This copies Length - count elements. For 5 items and count 2, elements 2 to 4 move
            ' to 0 to 2. count must be from 0 to the array length.
            Array.Copy(items, count, items, 0, UBound(items) - (count - 1))
            ReDim Preserve items(UBound(items) - count)
        End Sub

        ''' <summary>
        ''' Converts seconds to a readable text of whole minutes, rounded up.
        ''' </summary>
        ''' <param name="seconds">The Seconds to convert.</param>
        ''' <returns>A string of the minutes to show.</returns>
        Public Function FormatMinutes(ByVal seconds As Long) As String
            Dim result As String
            Dim count As Long

            result = ""
            ' Adding 59 before dividing rounds up. 61 seconds becomes 120 and shows 2 minutes,
            ' while 60 becomes 119 and shows 1. Zero or negative input shows the text for no
            ' minutes.
            seconds += 59

            If seconds >= 60 Then
                count = CLng(Fix(seconds / 60))
            Else
                count = 0
            End If

            If count > 0 Then
                ' IIf evaluates both branches, so the plural suffix is looked up even when count
                ' is 1.
                result = CStr(count) & CStr(GetLocalizedString(758)) & IIf(count = 1, "", GetLocalizedString(776))
            Else
                result = CStr(GetLocalizedString(782))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Converts seconds to a readable text of days, hours, minutes and seconds.
        ''' </summary>
        ''' <param name="seconds">The Seconds to convert.</param>
        ''' <returns>A string of the days, hours, minutes and seconds to show.</returns>
        Public Function FormatDuration(ByVal seconds As Long) As String
            Dim result As String
            Dim text As String
            Dim part As String
            Dim days, hours, minutes As Long

            text = ""

            If seconds > 0 Then
                seconds = Fix(seconds)

                ' Each unit is taken from what the larger units leave. For example, 3700 seconds
                ' gives 0 days, 1 hour, 1 minute and 40 seconds.
                If seconds >= 86400 Then
                    days = CLng(Fix(seconds / 86400))
                Else
                    days = 0
                End If

                If seconds - days * 86400 >= 3600 Then
                    hours = CLng(Fix((seconds - days * 86400) / 3600))
                Else
                    hours = 0
                End If

                If seconds - hours * 3600 - days * 86400 >= 60 Then
                    minutes = CLng(Fix((seconds - hours * 3600 - days * 86400) / 60))
                Else
                    minutes = 0
                End If

                seconds = seconds - minutes * 60 - hours * 3600 - days * 86400

                ' Text is built from the smallest unit up, and each larger unit is prepended to
                ' it. The separator is added only when a smaller unit already follows, and units
                ' of zero are left out.
                If seconds > 0 Then
                    text = CStr(seconds) & CStr(GetLocalizedString(826)) & IIf(seconds = 1, "", GetLocalizedString(776))
                End If

                If minutes > 0 Then
                    part = CStr(minutes) & CStr(GetLocalizedString(758)) & IIf(minutes = 1, "", GetLocalizedString(776))
                    If text <> "" Then
                        part &= CStr(GetLocalizedString(844))
                    End If
                    text = part & text
                End If

                If hours > 0 Then
                    part = CStr(hours) & CStr(GetLocalizedString(852)) & IIf(hours = 1, "", GetLocalizedString(776))
                    If text <> "" Then
                        part &= CStr(GetLocalizedString(844))
                    End If
                    text = part & text
                End If

                If days > 0 Then
                    part = CStr(days) & CStr(GetLocalizedString(866)) & IIf(days = 1, "", GetLocalizedString(776))
                    If text <> "" Then
                        part &= CStr(GetLocalizedString(844))
                    End If
                    text = part & text
                End If

                result = text
            Else
                result = CStr(GetLocalizedString(804))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gives back the current time as seconds since 1 January 1970.
        ''' </summary>
        ''' <returns>The seconds since 1 January 1970.</returns>
        Public Function GetUnixTimestamp() As Long
            ' CLng rounds the fractional seconds to the nearest whole second rather than
            ' truncating them.
            Return CLng((DateTime.UtcNow - New DateTime(1970, 1, 1)).TotalSeconds)
        End Function

        ''' <summary>
        ''' Generates a Random Number.
        ''' </summary>
        ''' <param name="min">The minimum Number for Generation.</param>
        ''' <param name="max">The exclusive upper bound for Generation.</param>
        ''' <returns>An Integer between the Min, Max.</returns>
        Public Function RandomBetween(ByVal min As Integer, ByVal max As Integer) As Integer
            ' Static keeps one Random for all calls, because instances made in quick succession
            ' can share a clock-based seed and repeat values. Next throws when min is greater than
            ' max and returns min when they are equal.
            Static globalRandomNumberGenerator As New Random
            Return globalRandomNumberGenerator.Next(min, max)
        End Function

        ''' <summary>
        ''' Generates a Random Number where both Min and Max can be returned.
        ''' </summary>
        Public Function CreateRandomInt_Small(ByVal min As Integer, ByVal max As Integer) As Integer
            Static globalRandomNumberGenerator As New Random
            Dim result As Integer
            Dim buffer As Byte()

            ' Swapping lets callers pass the bounds in either order.
            If min > max Then
                Dim swap As Integer = min
                min = max
                max = swap
            End If

            ' The upper bound passed to Next is exclusive, so max + 1 lets max itself be returned.
            If max < Integer.MaxValue Then
                result = globalRandomNumberGenerator.Next(min, max + 1)
            ElseIf min > Integer.MinValue Then
                ' Next(min, max + 1) would overflow at Integer.MaxValue, so the range is shifted
                ' down one and the result back up. For min 5, Next(4, MaxValue) + 1 covers 5
                ' through MaxValue.
                result = globalRandomNumberGenerator.Next(min - 1, max) + 1
            Else
                ' Both bounds sit at the Int32 limits, so four random bytes cover every Integer
                ' value.
                buffer = New Byte(3) {}
                globalRandomNumberGenerator.NextBytes(buffer)
                result = BitConverter.ToInt32(buffer, 0)
            End If

            Return result
        End Function

        ''' <summary>
        ''' Gives back the text between the opening and closing tag of the given name.
        ''' </summary>
        ''' <param name="source">The text to search.</param>
        ''' <param name="tag">The name of the tag.</param>
        ''' <returns>The text inside the tag, or an empty string.</returns>
        Public Function ExtractBetween(ByVal source As Object, ByVal tag As Object) As String
            Dim result As String
            Dim openTag As String
            Dim closeTag As String
            Dim startIndex As Long
            Dim length As Integer

            openTag = CStr(GetLocalizedString(878)) & CStr(tag) & CStr(GetLocalizedString(884))
            closeTag = CStr(GetLocalizedString(890)) & CStr(tag) & CStr(GetLocalizedString(884))
            ' InStr is 1-based and gives 0 when the tag is absent. Adding the tag length plus 2
            ' moves just past the opening tag only when the pieces around the name total two
            ' characters.
            startIndex = InStr(CStr(source).ToLower(), openTag.ToLower(), CompareMethod.Text) + CStr(tag).Length + 2
            ' Only the first opening and first closing tag are used. With no closing tag this
            ' length is negative, so Mid raises and the Catch below returns an empty string.
            length = CInt(InStr(CStr(source).ToLower(), closeTag.ToLower(), CompareMethod.Text) - startIndex)

            Try
                result = Mid(CStr(source), CInt(startIndex), length)
            Catch ex As Exception
                result = ""
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Replaces the text between the opening and closing tag of the given name.
        ''' </summary>
        ''' <param name="source">The text to change.</param>
        ''' <param name="tag">The name of the tag.</param>
        ''' <param name="value">The new text inside the tag.</param>
        ''' <returns>The changed text, or an empty string.</returns>
        Public Function ReplaceBetween(ByVal source As Object, ByVal tag As Object, ByVal value As Object) As String
            Dim result As String
            Dim openTag As String
            Dim closeTag As String
            Dim startIndex As Long
            Dim endIndex As Long
            Dim length As Integer
            Dim block As String
            Dim tail As String
            Dim replaced As String

            openTag = CStr(GetLocalizedString(878)) & CStr(tag) & CStr(GetLocalizedString(884))
            closeTag = CStr(GetLocalizedString(890)) & CStr(tag) & CStr(GetLocalizedString(884))
            startIndex = InStr(CStr(source).ToLower(), openTag.ToLower(), CompareMethod.Text)
            ' Adding the tag length plus 3 points one past the closing tag, so the block spans
            ' both tags. This needs the pieces around the name in the closing tag to total three
            ' characters.
            endIndex = InStr(CStr(source).ToLower(), closeTag.ToLower(), CompareMethod.Text) + CStr(tag).Length + 3
            length = CInt(endIndex - startIndex)
            Try
                block = Mid(CStr(source), CInt(startIndex), length)

                tail = ""
                If CStr(source).Length > endIndex Then
                    ' The tail is the text after the closing tag. It is cut off before the block is
                    ' replaced and added back afterwards.
                    tail = Mid(CStr(source), CInt(endIndex), CStr(source).Length)
                End If

                replaced = Left(CStr(source), CStr(source).Length - tail.Length)
                ' The block is cut from the source in its own casing, so this case-sensitive Replace
                ' finds it. A count of -1 replaces every copy, not only the first.
                replaced = Replace(replaced, block, openTag & CStr(value) & closeTag, 1, -1, CompareMethod.Binary)

                result = replaced & tail
            Catch ex As Exception
                result = ""
            End Try

            Return result
        End Function

        ''' <summary>
        ''' Gives back the text for a status code.
        ''' </summary>
        ''' <param name="code">The status code.</param>
        ''' <returns>The text of the status, or an empty string for an unknown code.</returns>
        Public Function GetStatusText(ByVal code As Object) As String
            Dim result As String

            ' code must be a number or numeric text, or CLng throws. Codes other than 0 to 5 and
            ' the multiples of 5 up to 35 go to Case Else.
            Select Case CLng(CStr(code))
                Case 0
                    result = CStr(GetLocalizedString(898))
                Case 1
                    result = CStr(GetLocalizedString(910))
                Case 2
                    result = CStr(GetLocalizedString(920))
                Case 3
                    result = CStr(GetLocalizedString(930))
                Case 4
                    result = CStr(GetLocalizedString(944))
                Case 5
                    result = CStr(GetLocalizedString(956))
                Case 10
                    result = CStr(GetLocalizedString(968))
                Case 15
                    result = CStr(GetLocalizedString(978))
                Case 20
                    result = CStr(GetLocalizedString(996))
                Case 25
                    result = CStr(GetLocalizedString(1012))
                Case 30
                    result = CStr(GetLocalizedString(1038))
                Case 35
                    result = CStr(GetLocalizedString(1054))
                Case Else
                    result = ""
            End Select

            Return result
        End Function

        ''' <summary>
        ''' Gives back the text of a file, or an empty string when there is no such file.
        ''' </summary>
        Public Function ReadFile(ByVal path As String) As String
            If Not System.IO.File.Exists(path) Then Return ""
            Return System.IO.File.ReadAllText(path)
        End Function

        ''' <summary>
        ''' Writes the text to a file, creating the file's folder first.
        ''' </summary>
        Public Sub WriteFile(ByVal path As String, ByVal text As String)
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(path))
            System.IO.File.WriteAllText(path, text)
        End Sub

        Public Function MsgBox(ByVal prompt As Object, ByVal buttons As MsgBoxStyle, ByVal title As Object) As MsgBoxResult
            Return Interaction.MsgBox(prompt, buttons, title)
        End Function

        Friend Function GetLocalizedString(ByVal id As Integer) As Object
            Return BoxingHelper.ResourceLookupHelper.GetString(id)
        End Function
    End Module
End Namespace
