Imports System
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Word
Imports Act.Framework
Imports Act.UI.Core

Partial Public Module General

    ''' <summary>
    ''' Never throws; an empty, null or unparsable input returns Nothing, which for a Date is
    ''' 0001-01-01 00:00, so callers cannot tell it apart from that real date.
    ''' </summary>
    Friend Function GDate(ByVal Input As Object) As Date
        ' Two nested layers of Try keep the function from throwing. A failure inside the text
        ' rules falls through to the plain conversion further down. Only an exception raised
        ' before those rules, such as one from the input's own ToString, reaches the outermost
        ' Catch and yields Nothing.
        Try
            ' DBNull must be caught before the ToString calls below.
            If TypeOf (Input) Is System.DBNull Then Return Nothing ' Happens when SetFieldValue(Form_Record.Key, Field_CoveredEndDate, Nothing) is called.
            ' Without this check, Input.ToString on the next line would throw; the outer Catch
            ' would still give Nothing, so the early return only spares the exception.
            If Input Is Nothing Then Return Nothing
            ' Whitespace-only text such as "   " is treated as empty as well.
            If Input.ToString.Trim = "" Then Return Nothing
            ' Date and System.DateTime are the same type, so a value that is already a date is
            ' returned unchanged.
            If TypeOf (Input) Is System.DateTime Or TypeOf (Input) Is Date Then Return CType(Input, System.DateTime)


            ' An exception anywhere inside this Try skips the remaining text rules and goes to the
            ' plain Date conversion instead of returning Nothing at once. It can come from the
            ' String cast, from ParseDuration or from CInt on a non-digit slice.
            Try
                ' A non-string input that cannot be converted throws here, skips every text rule
                ' and reaches the plain conversion at the end.
                Dim InputString As String = CType(Input, String)
                ' GVal reads only the leading number, while JustNumbers keeps every digit and dot,
                ' so the two agree only for plain numbers. "20240315" gives 20240315 from both,
                ' but "2024-03-15 14:30" gives 2024 against 202403151430, which sends that text
                ' past the numeric forms. Text with no digit at all makes the CDec of an empty
                ' string throw, and that Catch also moves on to the text forms.
                Dim InputValue As Decimal = GVal(InputString)
                ' This must stay ahead of the "Now" test further down; otherwise "Now+" input
                ' would return the bare current time.
                If IsInStr(InputString, "Now+") Then
                    ' The duration text is upper-cased before ParseDuration sees it.
                    Dim timeValue As String = InputString.ToUpper.Replace("NOW+", "")
                    ' The base is local time, so the result is local time plus the duration.
                    ' "now+PT15M" becomes "PT15M" and returns a time fifteen minutes ahead, and
                    ' "Now+1.02:30:00" returns one day and two and a half hours ahead. A duration
                    ' that ParseDuration rejects throws and ends in the plain conversion at the
                    ' end.
                    Dim nowValue As System.DateTime = Now()
                    nowValue = nowValue.Add(ParseDuration(timeValue))
                    Return nowValue
                End If
                Try
                    ' The numeric forms below are tried only when these two readings agree; any
                    ' exception in them is swallowed and the text forms are tried next.
                    If InputValue = CDec(JustNumbers(InputString, True, False, False)) Then
                        'Unix Timestamp YEAR 1970 (920444275)
                        If Len(InputString) > 8 And Len(InputString) < 12 And Not IsInStr(InputString, "/") And Not IsInStr(InputString, "-") And Not IsInStr(InputString, ":") Then
                            ' The epoch has no Kind, so ToLocalTime treats it as UTC. For example,
                            ' 1000000000 seconds gives 2001-09-09 01:46:40 UTC, shifted to local
                            ' time.
                            Dim Epoch As Date = CType("1970-01-01 00:00:00", Date)
                            ' Nine to eleven characters qualify here. Because JustNumbers keeps
                            ' the dot, a fractional count such as "920444275.5" also agrees with
                            ' GVal and adds the half second.
                            Dim UtcTime As Date = Epoch.AddSeconds(CDbl(InputValue))
                            Return UtcTime.ToLocalTime
                        ElseIf Len(InputString) > 12 And Len(InputString) < 18 And Not IsInStr(InputString, "-") And Not IsInStr(InputString, ":") Then
                            Dim Epoch As Date = CType("1970-01-01 00:00:00", Date)
                            ' Thirteen to seventeen characters are counted as milliseconds, so
                            ' 1000000000000 gives the same 2001-09-09 01:46:40 UTC as the
                            ' ten-digit seconds example. Exactly twelve characters are left for
                            ' the date-and-time form below.
                            Dim UtcTime As Date = Epoch.AddMilliseconds(CDbl(InputValue))
                            Return UtcTime.ToLocalTime
                        ElseIf Len(InputString) = 8 Then
                            ' Eight digits are tried as yyyyMMdd, then MMddyyyy, then ddMMyyyy,
                            ' and the first reading that passes the range checks wins. "20240315"
                            ' matches the first, and "03152024" fails the first (year 315) but
                            ' matches the second. "15032024" needs the third because month 15
                            ' fails the second. An ambiguous "01022024" is therefore read month
                            ' first, as 2 January.
                            Dim nYear As Integer = CInt(Mid(InputString, 1, 4))
                            Dim nMonth As Integer = CInt(Mid(InputString, 5, 2))
                            Dim nDay As Integer = CInt(Mid(InputString, 7, 2))
                            ' The day is only checked against 31, so "20200231" fails in the Date
                            ' conversion and the exception is swallowed.
                            If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                                ' A calendar date has no zone, so it is returned as it is.
                                Return CType(nYear & "-" & nMonth & "-" & nDay, Date)
                            End If
                            nYear = CInt(Mid(InputString, 5, 4))
                            nMonth = CInt(Mid(InputString, 1, 2))
                            nDay = CInt(Mid(InputString, 3, 2))
                            If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                                Return CType(nYear & "-" & nMonth & "-" & nDay, Date)
                            End If
                            ' If none of the three readings passes, nothing is returned here and
                            ' the input goes on to the text tests and then the plain conversion.
                            nYear = CInt(Mid(InputString, 5, 4))
                            nMonth = CInt(Mid(InputString, 3, 2))
                            nDay = CInt(Mid(InputString, 1, 2))
                            If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                                Return CType(nYear & "-" & nMonth & "-" & nDay, Date)
                            End If
                        ElseIf Len(InputString) = 12 Then
                            ' Twelve digits use the same three date orders, with the time always
                            ' in characters 9-12, so "202403151430" gives 2024-3-15 14:30. Hour
                            ' and minute are not range-checked, so "202403152599" throws in the
                            ' Date conversion. A bare twelve-digit string also fails the
                            ' longer-than-twelve test below, so it ends in the plain conversion.
                            Dim nYear As Integer = CInt(Mid(InputString, 1, 4))
                            Dim nMonth As Integer = CInt(Mid(InputString, 5, 2))
                            Dim nDay As Integer = CInt(Mid(InputString, 7, 2))
                            If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                                Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2), Date)
                            End If
                            ' This is the MMddyyyyHHmm reading, and the next one is ddMMyyyyHHmm;
                            ' the time slice never moves with the date order.
                            nYear = CInt(Mid(InputString, 5, 4))
                            nMonth = CInt(Mid(InputString, 1, 2))
                            nDay = CInt(Mid(InputString, 3, 2))
                            If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                                Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2), Date)
                            End If
                            nYear = CInt(Mid(InputString, 5, 4))
                            nMonth = CInt(Mid(InputString, 3, 2))
                            nDay = CInt(Mid(InputString, 1, 2))
                            If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                                Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2), Date)
                            End If
                        End If
                    End If
                Catch
                End Try
                ' Any remaining input that contains "Now" returns the current local time.
                If IsInStr(InputString, "Now") Then
                    ' Input containing "Now+" has already returned above, so only other text
                    ' containing "Now", in any letter case, arrives here.
                    Return Now
                ElseIf IsInStr(InputString, "T") And IsInStr(InputString, "Z") Then
                    'Convert UTC Format
                    'http://stackoverflow.com/questions/10286204/the-right-json-date-format
                    Try
                        ' This expects "2012-04-23T18:25:43.511Z": the year at 1-4, month 6-7, day
                        ' 9-10, hour 12-13, minute 15-16, second 18-19 and milliseconds 21-23. The
                        ' Z marks UTC, so the value is converted to local time.
                        If InputString.Length = 24 Then
                            ' The separators at characters 5, 8, 11, 14, 17 and 20 are skipped but
                            ' never checked, so only the digit slices matter.
                            Dim Y As Integer = CInt(Mid(InputString, 1, 4))
                            Dim M As Integer = CInt(Mid(InputString, 6, 2))
                            Dim D As Integer = CInt(Mid(InputString, 9, 2))
                            Dim H As Integer = CInt(Mid(InputString, 12, 2))
                            Dim N As Integer = CInt(Mid(InputString, 15, 2))
                            Dim S As Integer = CInt(Mid(InputString, 18, 2))
                            Dim MS As Integer = CInt(Mid(InputString, 21, 3))
                            ' Each part is padded before conversion, so "2012-04-23T18:25:43.511Z"
                            ' becomes "2012-04-23 18:25:43.511". That Date has no Kind, so
                            ' ToLocalTime treats it as UTC; at two hours ahead of UTC it returns
                            ' 20:25:43.511.
                            Return CType(Y.ToString("0000") & "-" & M.ToString("00") & "-" & D.ToString("00") & " " & H.ToString("00") & ":" & N.ToString("00") & ":" & S.ToString("00") & "." & MS.ToString("000"), Date).ToLocalTime
                        End If
                        ' This is the same layout without milliseconds. Other lengths leave this
                        ' branch and go to the plain conversion at the end.
                        If InputString.Length = 20 Then
                            Dim Y As Integer = CInt(Mid(InputString, 1, 4))
                            Dim M As Integer = CInt(Mid(InputString, 6, 2))
                            Dim D As Integer = CInt(Mid(InputString, 9, 2))
                            Dim H As Integer = CInt(Mid(InputString, 12, 2))
                            Dim N As Integer = CInt(Mid(InputString, 15, 2))
                            Dim S As Integer = CInt(Mid(InputString, 18, 2))
                            ' The same padding and UTC-to-local shift apply, with seconds as the
                            ' smallest unit.
                            Return CType(Y.ToString("0000") & "-" & M.ToString("00") & "-" & D.ToString("00") & " " & H.ToString("00") & ":" & N.ToString("00") & ":" & S.ToString("00"), Date).ToLocalTime
                        End If
                    Catch
                    End Try
                ElseIf Len(InputString.Replace("-", "").Replace("/", "").Replace(".", "").Replace(" ", "").Replace(":", "")) = 12 And Len(InputString) > 12 Then
                    ' Removing dashes, slashes, dots, spaces and colons turns "2024-03-15 14:30"
                    ' into "202403151430". The original must be longer than twelve characters, so
                    ' at least one separator was present; a bare twelve-digit string, handled by
                    ' the numeric forms above, is excluded.
                    InputString = InputString.Replace("-", "").Replace("/", "").Replace(".", "").Replace(" ", "").Replace(":", "")
                    Dim nYear As Integer = CInt(Mid(InputString, 1, 4))
                    Dim nMonth As Integer = CInt(Mid(InputString, 5, 2))
                    Dim nDay As Integer = CInt(Mid(InputString, 7, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        ' The three date orders and the fixed time slice match the twelve-digit
                        ' numeric form above.
                        Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2), Date)
                    End If
                    nYear = CInt(Mid(InputString, 5, 4))
                    nMonth = CInt(Mid(InputString, 1, 2))
                    nDay = CInt(Mid(InputString, 3, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2), Date)
                    End If
                    nYear = CInt(Mid(InputString, 5, 4))
                    nMonth = CInt(Mid(InputString, 3, 2))
                    nDay = CInt(Mid(InputString, 1, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2), Date)
                    End If
                ElseIf Len(InputString.Replace("-", "").Replace("/", "").Replace(".", "").Replace(" ", "").Replace(":", "")) = 14 And Len(InputString) > 14 Then
                    ' Fourteen characters after stripping are either date, hours, minutes and
                    ' seconds, or date, hours, minutes and a two-letter AM or PM. "2024-03-15
                    ' 14:30:45" gives "20240315143045", and "2024-03-15 02:30 PM" gives
                    ' "202403150230PM".
                    InputString = InputString.Replace("-", "").Replace("/", "").Replace(".", "").Replace(" ", "").Replace(":", "")
                    Dim nYear As Integer = CInt(Mid(InputString, 1, 4))
                    Dim nMonth As Integer = CInt(Mid(InputString, 5, 2))
                    Dim nDay As Integer = CInt(Mid(InputString, 7, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        ' ToUpper makes "pm" match as well; the marker is passed to the Date
                        ' conversion as typed.
                        If Mid(InputString, 13, 2).ToUpper = "AM" Or Mid(InputString, 13, 2).ToUpper = "PM" Then
                            Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & " " & Mid(InputString, 13, 2), Date)
                        Else
                            Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & ":" & Mid(InputString, 13, 2), Date)
                        End If
                    End If
                    nYear = CInt(Mid(InputString, 5, 4))
                    nMonth = CInt(Mid(InputString, 1, 2))
                    nDay = CInt(Mid(InputString, 3, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        If Mid(InputString, 13, 2).ToUpper = "AM" Or Mid(InputString, 13, 2).ToUpper = "PM" Then
                            Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & " " & Mid(InputString, 13, 2), Date)
                        Else
                            Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & ":" & Mid(InputString, 13, 2), Date)
                        End If
                    End If
                    nYear = CInt(Mid(InputString, 5, 4))
                    nMonth = CInt(Mid(InputString, 3, 2))
                    nDay = CInt(Mid(InputString, 1, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        If Mid(InputString, 13, 2).ToUpper = "AM" Or Mid(InputString, 13, 2).ToUpper = "PM" Then
                            Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & " " & Mid(InputString, 13, 2), Date)
                        Else
                            Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & ":" & Mid(InputString, 13, 2), Date)
                        End If
                    End If
                ElseIf Len(InputString.Replace("-", "").Replace("/", "").Replace(".", "").Replace(" ", "").Replace(":", "")) = 16 And Len(InputString) > 16 Then
                    ' Sixteen characters after stripping are taken as date, hours, minutes,
                    ' seconds and a two-letter marker in characters 15-16. "2024-03-15 02:30:45
                    ' PM" gives "20240315023045PM" and then 2024-3-15 02:30:45 PM. Those two
                    ' letters are not checked here; text the Date conversion rejects throws and
                    ' ends in the plain conversion.
                    InputString = InputString.Replace("-", "").Replace("/", "").Replace(".", "").Replace(" ", "").Replace(":", "")
                    Dim nYear As Integer = CInt(Mid(InputString, 1, 4))
                    Dim nMonth As Integer = CInt(Mid(InputString, 5, 2))
                    Dim nDay As Integer = CInt(Mid(InputString, 7, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & ":" & Mid(InputString, 13, 2) & " " & Mid(InputString, 15, 2), Date)
                    End If
                    nYear = CInt(Mid(InputString, 5, 4))
                    nMonth = CInt(Mid(InputString, 1, 2))
                    nDay = CInt(Mid(InputString, 3, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & ":" & Mid(InputString, 13, 2) & " " & Mid(InputString, 15, 2), Date)
                    End If
                    nYear = CInt(Mid(InputString, 5, 4))
                    nMonth = CInt(Mid(InputString, 3, 2))
                    nDay = CInt(Mid(InputString, 1, 2))
                    If nYear > 1900 And nYear < 2100 And nMonth > 0 And nMonth < 13 And nDay > 0 And nDay < 32 Then
                        Return CType(nYear & "-" & nMonth & "-" & nDay & " " & Mid(InputString, 9, 2) & ":" & Mid(InputString, 11, 2) & ":" & Mid(InputString, 13, 2) & " " & Mid(InputString, 15, 2), Date)
                    End If
                End If

            Catch
            End Try
            ' This is reached when no rule above returned, including length matches that failed
            ' every range check. The plain Date conversion reads strings using the current
            ' culture.
            Try
                ' The conversion starts again from the original Input object, not from any
                ' stripped text, because InputString existed only inside the Try above.
                Return CType(Input, Date)
            Catch
                Return Nothing
            End Try
        Catch
            Return Nothing
        End Try
    End Function

End Module
