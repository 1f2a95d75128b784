' Digit strings are checked and completed here. CalcCheckDigit turns a digit string into one check
' character by a weighted sum. LookupCountryCode maps a numeric prefix to a region or usage name
' through a range table. CompleteCode validates or completes a code of fixed length, using
' whatever check function the caller passes. CalcCheckDigit matches that function's Func(Of
' String, Char) shape. Nothing keeps state between calls.
Namespace GS1
''' <summary>
''' HideModuleName lets callers use these functions without writing the module name before them.
''' </summary>
<HideModuleName()> _
Public Module Functions
    ''' <summary>
    ''' Returns the check digit for a string of digits. Characters at odd positions counted from the
    ''' right (last, third from last, ...) weigh 3 and the rest weigh 1. For "9638507" the sum is
    ''' 27+6+9+8+15+0+21 = 86, the next multiple of ten is 90, so the result is '4'.
    ''' </summary>
    Function CalcCheckDigit(ByVal Str As String) As Char
        ' Each character counts as its character code minus 48, so '0' to '9' give 0 to 9. For an
        ' empty string the loop never runs, the sum stays 0 and the result is '0'.
        Dim ChkSum As Integer = 0
        For i As Integer = 1 To Str.Length
            Dim v As Integer = Asc(Str(i - 1)) - 48
            ' Str.Length - i is 0 for the last character, so weights run 3, 1, 3, ... from the
            ' right. For "9638507", i = 7 gives 7 * 3 = 21 and i = 6 gives 0 * 1 = 0.
            If ((Str.Length - i) And 1) = 0 Then v *= 3
            ChkSum += v
        Next
        ' Adding 9 before integer division rounds the sum up to a multiple of ten, which keeps the
        ' result in 0 to 9. A sum of 90 gives 99 \ 10 * 10 - 90 = 0, not 10.
        Dim chksum2 As Integer = ((ChkSum + 9) \ 10) * 10 - ChkSum
        ' Adding 48 turns the value 0 to 9 back into the character '0' to '9'.
        Return Chr(48 + chksum2)
    End Function
    ''' <summary>
    ''' Cases are tried top to bottom and the first match wins. Any value not listed falls to Case
    ''' Else, including negatives, 140 to 199 and values above 999.
    ''' </summary>
    Function LookupCountryCode(ByVal CountryCode As Integer) As String
        Select Case CountryCode
            ' The prefix arrives as an Integer, so leading zeros are gone: a prefix written "013"
            ' arrives as 13.
            Case 0 To 19 : Return "USA"
            Case 20 To 29 : Return "UNDEFINED"
            Case 30 To 39 : Return "USA"
            Case 40 To 49 : Return "UNDEFINED"
            Case 50 To 59 : Return "COUPONS"
            Case 60 To 139 : Return "USA"
            Case 200 To 299 : Return "UNDEFINED"
            Case 300 To 379 : Return "FRANCE"
            Case 380 : Return "BULGARIA"
            Case 383 : Return "SLOVENIA"
            Case 385 : Return "CROATIA"
            Case 387 : Return "BOSNIA AND HERZEGOVINA"
            Case 400 To 440 : Return "GERMANY"
            Case 450 To 459 : Return "JAPAN"
            Case 460 To 469 : Return "RUSSIAN FEDERATION"
            Case 470 : Return "KIRGHIZ REPUBLIC"
            Case 471 : Return "TAIWAN"
            Case 474 : Return "ESTONIA"
            Case 475 : Return "LATVIA"
            Case 476 : Return "AZERBAIJAN"
            Case 477 : Return "LITHUANIA"
            Case 478 : Return "UZBEKISTAN"
            Case 479 : Return "SRI LANKA"
            Case 480 : Return "PHILIPPINES"
            Case 481 : Return "BELARUS"
            Case 482 : Return "UKRAINE"
            Case 484 : Return "MOLDOVA"
            Case 485 : Return "ARMENIA"
            Case 486 : Return "GEORGIA"
            Case 487 : Return "KAZAKSTAN"
            Case 489 : Return "HONG KONG"
            Case 490 To 499 : Return "JAPAN"
            Case 500 To 509 : Return "UNITED KINGDOM"
            Case 520 : Return "GREECE"
            Case 528 : Return "LEBANON"
            Case 529 : Return "CYPRUS"
            Case 530 : Return "ALBANIA"
            Case 531 : Return "MACEDONIA"
            Case 535 : Return "MALTA"
            Case 539 : Return "IRELAND"
            Case 540 To 549 : Return "BELGIUM, LUXEMBOURG"
            Case 560 : Return "PORTUGAL"
            Case 569 : Return "ICELAND"
            Case 570 To 579 : Return "DENMARK"
            Case 590 : Return "POLAND"
            Case 594 : Return "ROMANIA"
            Case 599 : Return "HUNGARY"
            Case 600 To 601 : Return "SOUTH AFRICA"
            Case 603 : Return "GHANA"
            Case 608 : Return "BAHRAIN"
            Case 609 : Return "MAURITIUS"
            Case 611 : Return "MOROCCO"
            Case 613 : Return "ALCERIA"
            Case 616 : Return "KENYA"
            Case 618 : Return "IVORY COAST"
            Case 619 : Return "TUNISIA"
            Case 621 : Return "SYRIA"
            Case 622 : Return "EGYPT"
            Case 624 : Return "LIBYA"
            Case 625 : Return "JORDAN"
            Case 626 : Return "IRAN"
            Case 627 : Return "KUWAIT"
            Case 628 : Return "SAUDI ARABIA"
            Case 629 : Return "UNITED ARAB EMIRATES"
            Case 640 To 649 : Return "FINLAND"
            Case 690 To 695 : Return "CHINA"
            Case 700 To 709 : Return "NORWAY"
            Case 729 : Return "ISRAEL"
            Case 730 To 739 : Return "SWEDEN"
            Case 740 : Return "GUATEMALA"
            Case 741 : Return "EL SALVADOR"
            Case 742 : Return "HONDURAS"
            Case 743 : Return "NICARAGUA"
            Case 744 : Return "COSTA RICA"
            Case 745 : Return "PANAMA"
            Case 746 : Return "DOMINICAN REPUBLIC"
            Case 750 : Return "MEXICO"
            Case 754 To 755 : Return "CANADA"
            Case 759 : Return "VENEZUELA"
            Case 760 To 769 : Return "SWITZERLAND"
            Case 770 : Return "COLOMBIA"
            Case 773 : Return "URUGUAY"
            Case 775 : Return "PERU"
            Case 777 : Return "BOLIVIA"
            Case 779 : Return "ARGENTINA"
            Case 780 : Return "CHILE"
            Case 784 : Return "PARAGUAY"
            Case 786 : Return "ECUADOR"
            Case 789 To 790 : Return "BRAZIL"
            Case 800 To 839 : Return "ITALY"
            Case 840 To 849 : Return "SPAIN"
            Case 850 : Return "CUBA"
            Case 858 : Return "SLOVAKIA"
            Case 859 : Return "CZECH REPUBLIC"
            Case 860 : Return "YUGOSLAVIA"
            Case 865 : Return "MONGOLIA"
            Case 867 : Return "NORTH KOREA"
            Case 869 : Return "TURKEY"
            Case 870 To 879 : Return "NETHERLANDS"
            Case 880 : Return "SOUTH KOREA"
            Case 884 : Return "CAMBODIA"
            Case 885 : Return "THAILAND"
            Case 888 : Return "SINGAPORE"
            Case 890 : Return "INDIA"
            Case 893 : Return "VIETNAM"
            Case 899 : Return "INDONESIA"
            Case 900 To 919 : Return "AUSTRIA"
            Case 930 To 939 : Return "AUSTRALIA"
            Case 940 To 949 : Return "NEW ZEALAND"
            Case 950 : Return "GS1 GLOBAL OFFICE"
            Case 955 : Return "MALAYSIA"
            Case 958 : Return "MACAU"
            Case 977 : Return "SERIAL PUBLICATIONS ISSN"
            Case 978 To 979 : Return "BOOKS, etc.,"
            Case 980 : Return "REFUND RECEIPTS"
            Case 981 To 982 : Return "COMMON CURRENCY COUPONS"
            Case 990 To 999 : Return "COUPONS"
            Case Else : Return "UNDEFINED"
        End Select
    End Function

    ''' <summary>
    ''' The full code of Length digits: Digits is the whole code when HasCheckDigit is True (its
    ''' check digit is then validated), or its first Length - 1 digits when False (the check digit
    ''' is then calculated and appended). Throws ArgumentException for non-digits, a wrong length or
    ''' a wrong check digit, and ArgumentOutOfRangeException for a company prefix outside 6 to 12.
    ''' </summary>
    Friend Function CompleteCode(ByVal Name As String, ByVal Digits As String, ByVal Length As Integer, ByVal CompanyPrefixLength As Integer, _
                                 ByVal HasCheckDigit As Boolean, ByVal CheckDigit As Func(Of String, Char)) As String
        ' With HasCheckDigit False and Length 13, the caller must supply 12 digits.
        Dim BaseLen As Integer = If(HasCheckDigit, Length, Length - 1)
        ' OrElse stops at the first true test, so a Nothing string never reaches .Length or All.
        If Digits Is Nothing OrElse Digits.Length <> BaseLen OrElse Not Digits.All(AddressOf Char.IsDigit) Then
            Throw New ArgumentException(Name & " must have " & BaseLen & " digits", "Digits")
        End If
        ' This range check runs after the digit check, so bad Digits raise ArgumentException
        ' before a bad prefix length is looked at.
        If CompanyPrefixLength < 6 OrElse CompanyPrefixLength > 12 Then
            Throw New ArgumentOutOfRangeException("CompanyPrefixLength", CompanyPrefixLength, "6 to 12 digits")
        End If
        ' The check is always computed over the first Length - 1 characters. Without a check digit
        ' that is the whole input. With one, the last character is left out so it can be compared.
        Dim Check As Char = CheckDigit(Digits.Substring(0, Length - 1))
        ' Completion path: for "9638507" with Length 8, the result is "96385074".
        If Not HasCheckDigit Then Return Digits & Check
        ' Validation path: "96385074" with Length 8 computes '4', matches the last digit, and is
        ' returned unchanged. Any other last digit throws.
        If Digits(Length - 1) <> Check Then Throw New ArgumentException("Invalid check digit", "Digits")
        Return Digits
    End Function
End Module
End Namespace
