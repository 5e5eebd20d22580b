Option Explicit On
Imports LibLorbeto.Compat
Imports System.Globalization
Imports System.Reflection
Imports LibLorbeto.Globals.modGlobals

Namespace LibLorbeto
''' <summary>
'''  Sub procedures which handle dates
''' formats dates in a consistent manner for assorted tasks
''' interrogates locale for language and switches month names to English language if necessary
''' </summary>
''' <remarks></remarks>
Public Class clsDateSubs
  Private Initialised As Boolean
  Public TranslateMonthNames As Boolean

  ''' <summary>
  ''' Upper bound 12 gives slots 0 to 12; months use 1 to 12, slot 0 stays Nothing and 13 throws.
  ''' </summary>
  Private mvarShortMonthNames(12) As String
  Private mvarEnglishMonthNames(12) As String
  Private mvarFullEnglishMonthNames(12) As String

  Public CommaThousandSeparator As Boolean
  Private mvarLocalDateFormat As String
  Private mvarDateSeparator As String

  Private mvarYearField As Integer
  Private mvarMonthField As Integer
  Private mvarDayField As Integer

  Sub New()
    mvarLocalDateFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
    ' The pattern comes from CurrentCulture and the separator from CurrentUICulture; these can
    ' differ when display language and regional format are set separately.
    mvarDateSeparator = System.Globalization.CultureInfo.CurrentUICulture.DateTimeFormat.DateSeparator

    SetupLocale()
  End Sub

  Default Public ReadOnly Property FullEnglishMonthNames(ByVal Index As Integer) As String
    Get
      If Not Initialised Then SetupLocale()
      Return mvarFullEnglishMonthNames(Index)
    End Get
  End Property

  ReadOnly Property EnglishMonthNames(ByVal Index As Integer) As String

    Get
      If Not Initialised Then SetupLocale()
      Return mvarEnglishMonthNames(Index)
    End Get
  End Property

  ReadOnly Property ShortMonthNames(ByVal Index As Integer) As String
    Get
      If Not Initialised Then SetupLocale()
      Return mvarShortMonthNames(Index)
    End Get
  End Property

  ''' <summary>
  ''' Removes the seconds part of the DateOfTrade as modern excel sheets include seconds which confuse the date of trades
  ''' </summary>
  ''' <param name="DateOfTrade">Datevalue of date and time</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function RemoveSeconds(ByVal DateOfTrade As Date) As Date
    ' Seconds and fractions are dropped, so 14:37:52.5 becomes 14:37:00.
    RemoveSeconds = DateOfTrade.Date.Add(New TimeSpan(DateOfTrade.Hour, DateOfTrade.Minute, 0))
  End Function


  ReadOnly Property SysDateYearField() As Integer
    Get
      If Not Initialised Then SetupLocale()

      Return mvarYearField
    End Get
  End Property


  ReadOnly Property SysDateMonthField() As Integer
    Get
      If Not Initialised Then SetupLocale()
      Return mvarMonthField
    End Get
  End Property

  ReadOnly Property SysDateDayField() As Integer
    Get
      If Not Initialised Then SetupLocale()
      Return mvarDayField
    End Get
  End Property

  Public Function DateFormatString() As String
    Return mvarLocalDateFormat
  End Function

  Public Function DateSeparator() As String
      Return mvarDateSeparator
  End Function

  Public Sub SetupLocale()
    Dim Idx As Integer

    If Not Initialised Then
      Try
        DetectDMYFields()
        If CultureInfo.CurrentUICulture.NumberFormat.CurrencyDecimalSeparator = "." Then
          CommaThousandSeparator = False
        Else
          CommaThousandSeparator = True
        End If

        mvarFullEnglishMonthNames(1) = "January"
        mvarFullEnglishMonthNames(2) = "February"
        mvarFullEnglishMonthNames(3) = "March"
        mvarFullEnglishMonthNames(4) = "April"
        mvarFullEnglishMonthNames(5) = "May"
        mvarFullEnglishMonthNames(6) = "June"
        mvarFullEnglishMonthNames(7) = "July"
        mvarFullEnglishMonthNames(8) = "August"
        mvarFullEnglishMonthNames(9) = "September"
        mvarFullEnglishMonthNames(10) = "October"
        mvarFullEnglishMonthNames(11) = "November"
        mvarFullEnglishMonthNames(12) = "December"
        mvarEnglishMonthNames(1) = "JAN"
        mvarEnglishMonthNames(2) = "FEB"
        mvarEnglishMonthNames(3) = "MAR"
        mvarEnglishMonthNames(4) = "APR"
        mvarEnglishMonthNames(5) = "MAY"
        mvarEnglishMonthNames(6) = "JUN"
        mvarEnglishMonthNames(7) = "JUL"
        mvarEnglishMonthNames(8) = "AUG"
        mvarEnglishMonthNames(9) = "SEP"
        mvarEnglishMonthNames(10) = "OCT"
        mvarEnglishMonthNames(11) = "NOV"
        mvarEnglishMonthNames(12) = "DEC"

        'get correct monthnames and check translation
        For Idx = 1 To 12
          ' The name is upper-cased to compare with the English list; any month that differs sets
          ' TranslateMonthNames, which this class never sets back to False.
          mvarShortMonthNames(Idx) = Format(New Date(2020, Idx, 1), "MMM").ToUpper

          'set flag if translation needed
          If mvarShortMonthNames(Idx) <> mvarEnglishMonthNames(Idx) Then TranslateMonthNames = True
        Next
        ' This is set last, so a failure part-way leaves it False and the property getters call
        ' SetupLocale again.
        Initialised = True
      Catch ex As Exception

        cLog.AddAction(ex, MethodBase.GetCurrentMethod())
      End Try
    End If
  End Sub

  Private Sub DetectDMYFields()
    Dim OurDate As Date
    Dim TempString As String
    Dim DayPos As Integer
    Dim MonthPos As Integer
    Dim YearPos As Integer

    Try
      ' 25 December 2001 keeps day, month and year text distinct. "01" catches a two-digit year,
      ' and Instr returns 0 when not found.
      OurDate = New Date(2001, 12, 25)

      TempString = OurDate.ToString

      YearPos = Instr(TempString, "2001", CompareMethod.Text)
      If YearPos = 0 Then YearPos = Instr(TempString, "01", CompareMethod.Text)
      MonthPos = Instr(TempString, "12", CompareMethod.Text)
      DayPos = Instr(TempString, "25", CompareMethod.Text)
      ' "25/12/2001" gives day 1, month 2, year 3; "12/25/2001" gives month 1, day 2; "2001-12-25"
      ' gives year 1, month 2, day 3.
      If YearPos = 1 Then
        mvarYearField = 1
        If MonthPos > YearPos And DayPos > MonthPos Then
          mvarMonthField = 2
          mvarDayField = 3
        Else
          If MonthPos < DayPos Then
            mvarMonthField = 3
            mvarDayField = 2
          End If
        End If
      Else
        mvarYearField = 3
        If MonthPos > DayPos Then
          mvarMonthField = 2
          mvarDayField = 1
        Else
          mvarMonthField = 1
          mvarDayField = 2
        End If
      End If
    Catch ex As Exception

      cLog.AddAction(ex, MethodBase.GetCurrentMethod())
    End Try
  End Sub

  Public Function LocalDateFormat() As String
    LocalDateFormat = System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern
  End Function

  Public Function ShortFormatDate(ByVal DateToFormat As String) As String
    Dim TempDate As Date

    Try
      ' IsDate and Date.Parse can disagree; text that either rejects is returned unchanged.
      If Not IsDate(DateToFormat) Then
        ShortFormatDate = DateToFormat
      Else
        TempDate = Date.Parse(DateToFormat, DateTimeFormatInfo.CurrentInfo)
        ' Implicit conversion gives the local short date, plus the time only when it is not
        ' midnight.
        ShortFormatDate = TempDate
      End If
    Catch ex As Exception
      ' Most likely culprit is not convertable error.
      ShortFormatDate = DateToFormat
    End Try

  End Function

  Public Function FormatDayMonth(ByVal DateToFormat As String) As String
    Dim TempDate As Date

    If Not Initialised Then SetupLocale()

    Try
      ' Text that is no date comes back unchanged.
      If Not IsDate(DateToFormat) Then
        Return DateToFormat
      Else
        TempDate = DateValue(DateToFormat)
        ' Day comes first when the local order puts it before the month, giving 25/12 rather than
        ' 12/25. In a custom format "/" stands for the culture's date separator.
        If mvarMonthField > mvarDayField Then
          Return Format(TempDate, "dd/MM")
        Else
          Return Format(TempDate, "MM/dd")
        End If

      End If

    Catch ex As Exception

      Throw

    End Try
  End Function

  ''' <summary>
  ''' Converts assorted strings into a valid datevalue for use in date based functions
  ''' ie converts the text into a value recognised by a computer
  ''' </summary>
  ''' <param name="strDate">valid date string</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function DateValue(ByVal strDate As String) As Date
    Dim TempDate As Date
    Try
      ' Parsing uses the current culture, so "04/05/2014" is 4 May or 5 April depending on locale;
      ' Nothing or bad text throws.
      TempDate = Date.Parse(strDate, DateTimeFormatInfo.CurrentInfo)
      Return TempDate
    Catch ex As Exception
      Throw
    End Try
  End Function

  ''' <summary>
  ''' standard short date for year / month
  '''  Europeans use 28/04/2014 whilst americans use 04/28/14
  '''   when we cut off the day the europeans show 04/2014 whilst the americans show 2014/04 which make it much easier to sort the months into chronological order and compare months
  ''' </summary>
  ''' <param name="DateToFormat">a valid datevalue</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ShortFormatDate(ByVal DateToFormat As Date) As String
    ' This uses the pattern read in the constructor, so later culture changes are not reflected;
    ' LocalDateFormat reads it afresh.
    Return Format(DateToFormat, mvarLocalDateFormat)
  End Function


  ''' <summary>
  '''   formats local short date version of double 
  ''' </summary>
  ''' <param name="DateToFormat">Double value of date</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function ShortFormatDate(ByVal DateToFormat As Double) As String
    Dim TempDate As Date

    ' This is an OLE Automation date, where 0 is 30 December 1899 and 43831 is 1 January 2020; an
    ' out-of-range value throws.
    TempDate = Date.FromOADate(DateToFormat)
    Return Format(TempDate, mvarLocalDateFormat)
  End Function
  ''' <summary>
  '''   Takes import sheets with references like $DD$-$MMM$-$YY$ - eg 01-JAN-15  - shorthand for real date corresponding to the 1st January 2015 and converts the
  '''      date snippets into the current actual date in usable format 
  ''' </summary>
  ''' <param name="ConvString"></param>
  ''' <returns>true date string</returns>
  ''' <remarks>for system import sheet paths etc</remarks>
  Public Function ConvertMyDateVar(ByVal ConvString As String) As String
    Try
      ' Convert day field
      ConvString = Replace(ConvString, "$WEEKDAY$", "$DAY$", 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$YYYY$", "$YEAR$", 1, -1, CompareMethod.Text)
      ' Binary compare means only upper-case $DAY$ expands, while the other tokens match in any
      ' case.
      ConvString = Replace(ConvString, "$DAY$", Format(Now(), "ddd"), 1, -1, CompareMethod.Binary)
      ConvString = Replace(ConvString, "$DATE$", Format(Now(), "yyyyMMdd"), 1, -1, CompareMethod.Text)
      ' "$DD$-$MMM$-$YY$" on 1 January 2015 gives "01-Jan-15" in an English culture; month names
      ' follow the current culture and are not upper-cased.
      ConvString = Replace(ConvString, "$MMM$", Format(Now(), "MMM"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$DD$", Format(Now(), "dd"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$MM$", Format(Now(), "MM"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$MONTH$", Format(Now(), "MMMM"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$YY$", Format(Now(), "yy"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$YEAR$", Format(Now(), "yyyy"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$TODAY$", ShortFormatDate(Now()), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$7DAYSAGO$", ShortFormatDate(DateMinus(Now(), 7)), 1, -1, CompareMethod.Text)
      ' H has no leading zero and dots replace colons, so 9:05:30 gives "9.05.30".
      ConvString = Replace(ConvString, "$TIME$", Format(Now(), "H.mm.ss"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$SHORTTIME$", Format(Now(), "H.mm"), 1, -1, CompareMethod.Text)
      ConvString = Replace(ConvString, "$HH$", Format(Now(), "HH"), 1, -1, CompareMethod.Text)
      ' VB's = treats Nothing and "" as equal, so a Nothing result is returned as an empty string.
      If ConvString = vbNullString Then
        ConvString = ""
      End If

      Return ConvString

    Catch ex As Exception

      ConvertMyDateVar = ConvString
      cLog.AddAction(ex, MethodBase.GetCurrentMethod())
    End Try

  End Function

  ''' <summary>
  ''' subtracts N days to date
  ''' </summary>
  ''' <param name="ADate">Datevalue</param>
  ''' <param name="Days">number of days</param>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function DateMinus(ByVal ADate As Date, ByVal Days As Integer) As Date
    DateMinus = ADate.AddDays(-Days)
  End Function

  Public Function DatePlus(ByVal ADate As Date, ByVal Days As Integer) As Date
    DatePlus = ADate.AddDays(Days)
  End Function

End Class
End Namespace
