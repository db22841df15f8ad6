Imports Excel = Microsoft.Office.Interop.Excel

Partial Module modSupport

    ' Constants
    Public Const MachineEpsilon As Double = 0.0000000000000005
    Public Const MaxRealNumber As Double = 1.0E+300
    Public Const MinRealNumber As Double = 1.0E-300
    Private Const BigNumber As Double = 1.0E+70
    Private Const SmallNumber As Double = 1.0E-70
    Private Const PiNumber As Double = 3.14159265358979

    Private oExcel As Object = Globals.ThisAddIn.Application

#Region "Methods to Read Data"

    ''' <summary>
    ''' Read data from an excel column and store them in an array
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetter">string variable to represent a colum letter, for instance "F2"</param>
    ''' <returns>Array of Data, string</returns>
    ''' <remarks></remarks>
    Public Function ReadString(ByVal oWS As Excel.Worksheet, ByVal CLetter As String) As String()

        ''Variables
        Dim oArray() As String
        Dim B, TRow, a As Double
        Dim [oR] As Excel.Worksheet

        [oR] = oWS
        CLetter = Trim(CLetter)
        ' End(xlUp) from the sheet's last row finds the last non-empty cell, and subtracting 1
        ' leaves out the header in row 1. An empty or header-only column gives TRow = 0, and the
        ' function returns Nothing.
        TRow = [oR].Cells([oR].Rows.Count, GetIndex(CLetter)).End(Excel.XlDirection.xlUp).Row - 1
        a = 0

        With [oR]
            For B = 1 To TRow
                ' Blank cells are skipped and later values move up, so array positions match sheet
                ' rows only when the column has no gaps.
                If CStr(.Cells(B + 1, GetIndex(CLetter)).Value) <> "" Then
                    a = a + 1
                    ' Index 0 stays unused and values start at 1. Each value triggers a copy of
                    ' the array.
                    ReDim Preserve oArray(a)
                    oArray(a) = .Cells(B + 1, GetIndex(CLetter)).Value
                End If
            Next
        End With

        [oR] = Nothing

        Return oArray
    End Function

    ''' <summary>
    ''' Read data from an excel column and store them in an array
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetter">string variable to represent a colum letter, for instance "F2"</param>
    ''' <returns>Array of Data, Double</returns>
    ''' <remarks></remarks>
    Public Function ReadDouble(ByVal oWS As Excel.Worksheet, ByVal CLetter As String) As Double()

        ''Variables
        Dim oArray() As Double
        Dim B, TRow, a As Double
        Dim [oR] As Excel.Worksheet

        [oR] = oWS
        CLetter = Trim(CLetter)
        ' Each non-empty cell must convert to Double, or the assignment below throws.
        TRow = [oR].Cells([oR].Rows.Count, GetIndex(CLetter)).End(Excel.XlDirection.xlUp).Row - 1
        a = 0

        With [oR]
            For B = 1 To TRow
                If CStr(.Cells(B + 1, GetIndex(CLetter)).Value) <> "" Then
                    a = a + 1
                    ReDim Preserve oArray(a)
                    oArray(a) = .Cells(B + 1, GetIndex(CLetter)).Value
                End If
            Next
        End With

        [oR] = Nothing

        Return oArray
    End Function

    ''' <summary>
    ''' Read data from excel columns and store them in 2-D array
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetters">A string include multiple column letters, for instance "F2, G2"</param>
    ''' <returns>2-D array of Data, string</returns>
    ''' <remarks></remarks>
    Public Function ReadStrings(ByVal oWS As Excel.Worksheet, ByVal CLetters As String) As String(,)
        Dim tmp() As String = Split(CLetters, ", ")
        Dim oArray() As String
        Dim oArrays(,) As String
        Dim i, j As Integer


        For i = LBound(tmp) To UBound(tmp)

            tmp(i) = Trim(tmp(i))


            ' Each entry must have at least three characters, and only the first three are passed
            ' on. Entries must be separated by exactly ", ".
            oArray = ReadString(oWS, tmp(i).Substring(0, 3))

            If i = LBound(tmp) Then
                ' The array is sized from the first column, so every later column must yield at
                ' most that many values. An empty column returns Nothing and UBound then throws.
                ' Row 0 and column 0 stay unused.
                ReDim oArrays(UBound(oArray), UBound(tmp) + 1)
            End If

            For j = 1 To UBound(oArray)
                oArrays(j, i + 1) = oArray(j)
            Next j
        Next i

        Return oArrays

    End Function

    ''' <summary>
    ''' Read data from excel columns and store them in 2-D array
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetters">A string include multiple column letters, for instance "F2, G2"</param>
    ''' <param name="AddConstant">Boolean variable to specify if a column of 1 should be added in the first one</param>
    ''' <returns>2-D array of Data, Double</returns>
    ''' <remarks></remarks>
    Public Function ReadDoubles(ByVal oWS As Excel.Worksheet, ByVal CLetters As String, Optional ByVal AddConstant As Boolean = False) As Double(,)

        Dim tmp() As String = Split(CLetters, ", ")
        Dim oArray() As Double
        Dim oArrays(,) As Double
        Dim i, j As Integer


        For i = LBound(tmp) To UBound(tmp)

            tmp(i) = Trim(tmp(i))

            oArray = ReadDouble(oWS, tmp(i).Substring(0, 3))

            If i = LBound(tmp) Then
                ' A Boolean compares equal to 0 when False.
                If AddConstant = 0 Then
                    ReDim oArrays(UBound(oArray), UBound(tmp) + 1)
                Else
                    ' One extra column is added. Column 1 holds the 1s and the data columns start
                    ' at column 2.
                    ReDim oArrays(UBound(oArray), UBound(tmp) + 2)
                    For j = 1 To UBound(oArray)
                        oArrays(j, 1) = 1
                    Next j
                End If
            End If

            For j = 1 To UBound(oArray)
                If AddConstant = 0 Then
                    oArrays(j, i + 1) = oArray(j)
                Else
                    oArrays(j, i + 2) = oArray(j)
                End If

            Next j
        Next i

        Return oArrays

    End Function

    ''' <summary>
    ''' Read a name from Excel workbook
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetter">string variable to represent a colum letter, for instance "F2"</param>
    ''' <param name="RNum">Row Number</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Function ReadName(ByVal oWS As Excel.Worksheet, ByVal CLetter As String, Optional ByVal RNum As Double = 1) As String

        ''Variables
        CLetter = Trim(CLetter)
        Dim str As String
        Dim [oR] As Excel.Worksheet

        [oR] = oWS
        ' The row number is appended to the letters. For example, "F" and 1 give "F1".
        str = [oR].Range(CLetter & RNum).Value

        [oR] = Nothing

        Return str
    End Function

    ''' <summary>
    ''' Read data from an excel column and store them in an array
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetter">string variable to represent a colum letter, for instance "F2"</param>
    ''' <param name="Numrow">total row number, if this is not specified, the program will calculate it automatically</param>
    ''' <returns>Range of Data</returns>
    ''' <remarks></remarks>
    Public Function ReadRange(ByVal oWS As Excel.Worksheet, ByVal CLetter As String, Optional ByVal Numrow As Double = 1.0E+99) As Excel.Range

        ''Variables
        CLetter = Trim(CLetter)
        Dim Ind As Double
        Dim TRow As Double
        Dim [oR] As Excel.Worksheet
        Dim oA As Excel.Range

        Ind = GetIndex(CLetter)
        [oR] = oWS

        ' 1.0E+99 marks that Numrow was not supplied, and the last non-empty row is used instead.
        If Numrow = 1.0E+99 Then
            TRow = [oR].Cells([oR].Rows.Count, Ind).End(Excel.XlDirection.xlUp).Row() ''time length of data
        Else
            ' Numrow is the last row, not a count. For example, 10 gives rows 2 to 10, which is
            ' nine cells.
            TRow = Numrow
        End If

        ' With no rows below the header, the function returns Nothing.
        If Not TRow < 2 Then
            oA = [oR].Range([oR].Cells(2, Ind), [oR].Cells(TRow, Ind))
        End If

        [oR] = Nothing

        Return oA

    End Function

    ''' <summary>
    ''' Read a single cell data using letter and number from Excel workbook
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetter">string variable to represent a colum letter, for instance "F2"</param>
    ''' <param name="RNum">Row number</param>
    ''' <returns>Range of Data</returns>
    ''' <remarks></remarks>
    Public Function ReadRangeSingle(ByVal oWS As Excel.Worksheet, ByVal CLetter As String, Optional ByVal RNum As Double = 1) As Excel.Range

        ''Variables
        CLetter = Trim(CLetter)
        Dim [oR] As Excel.Worksheet
        Dim oA As Excel.Range

        [oR] = oWS

        oA = [oR].Range(CLetter & RNum)
        [oR] = Nothing

        Return oA
    End Function

    ''' <summary>
    ''' Read names from excel columns and store them in an array
    ''' </summary>
    ''' <param name="oWS">object as worksheet to read the data from one of its cells</param>
    ''' <param name="CLetters">A string include multiple column letters, for instance "F2, G2"</param>
    ''' <param name="AddConstant">Add constant=1 at the first place</param>
    ''' <returns>Array of Names, string</returns>
    ''' <remarks></remarks>
    Public Function ReadNames(ByVal oWS As Excel.Worksheet, ByVal CLetters As String, Optional ByVal AddConstant As Boolean = False) As String()

        Dim tmp() As String = Split(CLetters, ", ")
        Dim oArray() As String
        Dim i As Integer

        ' The slots match the columns of ReadDoubles called with the same CLetters and
        ' AddConstant.
        If AddConstant = 0 Then
            ReDim oArray(UBound(tmp) + 1)
        Else
            ReDim oArray(UBound(tmp) + 2)
            oArray(1) = "Constant"
        End If

        For i = LBound(tmp) To UBound(tmp)

            tmp(i) = Trim(tmp(i))

            If AddConstant = 0 Then
                ' ReadName defaults to row 1, the header row.
                oArray(i + 1) = ReadName(oWS, tmp(i).Substring(0, 3))
            Else
                oArray(i + 2) = ReadName(oWS, tmp(i).Substring(0, 3))
            End If
        Next i

        Return oArray

    End Function

#End Region

#Region "Methods Using Excel Algorithm"

    ''' <summary>
    ''' Excel Algorithm
    ''' Returns the greatest common divisor (or GCD) of a set of numbers, that is, the 
    ''' highest positive integer that divides evenly into each set. Numbers can be 
    ''' positive or negative integers between -2^53 and 2^53 (inclusive). All numbers 
    ''' are rounded down to integers, and zero and negative numbers are not allowed.
    ''' </summary>
    ''' <param name="First_Int">The first positive number, 0 < first_integer < 9007199254740991.</param>
    ''' <param name="Second_Int">The second positive number, 0 < second_integer < 9007199254740991.</param>
    ''' <returns>The greatest common divisor (or GCD) of a set of numbers, that is, the 
    ''' highest positive integer that divides evenly into each number.</returns>
    ''' <remarks></remarks>
    Public Function GCD_Of(ByVal First_Int As Int32, ByVal Second_Int As Int32)

        ' Variables
        Dim ErrMsg As String = "ERROR: "
        Dim NumberError As String = "Invalid numeric argument(s)"
        Dim ValueError As String = "Argument(s) must be non-zero"
        Dim InStrPos As Int32
        Dim intStopLoop As Int32 = 1
        Dim intStop As Double = intStopLoop

        ' Validate argument numeric value
        If Not IsNumeric(First_Int) Or Not IsNumeric(Second_Int) Then
            ' Errors come back as strings rather than exceptions. The function returns Object, so
            ' callers must check the type of the result.
            Return ErrMsg & NumberError
        End If

        ' Convert arguments to Long Data Type
        First_Int = Convert.ToInt32(CDec(First_Int))
        Second_Int = Convert.ToInt32(CDec(Second_Int))

        ' Check for decimal portion in arguments
        If InStr(First_Int, ".") > 0 Or InStr(Second_Int, ".") > 0 Then
            Return ErrMsg & NumberError
        End If

        If First_Int < 0 Then
            First_Int = 0 - First_Int
        End If
        If Second_Int < 0 Then
            Second_Int = 0 - Second_Int
        End If

        ' This is checked after taking absolute values, so only zero arguments reach it.
        If First_Int = 0 Or Second_Int = 0 Then
            Return ErrMsg & ValueError
        End If

        ' Switch variables where First_Int is > Second_Int
        If First_Int < Second_Int Then
            intStopLoop = First_Int
            First_Int = Second_Int
            Second_Int = intStopLoop
        End If

        ' This is Euclid's remainder loop, and intStop starts nonzero so it runs at least once.
        ' For 18 and 12: 18 - 1*12 = 6, then 12 - 2*6 = 0, so the result is 6.
        Do Until intStop = 0
            intStopLoop = First_Int \ Second_Int

            ' Check for decimal portion in result
            InStrPos = InStr(intStopLoop, ".")
            If InStrPos > 0 Then
                ' Get integer result from division
                intStopLoop = Left(intStopLoop, InStrPos - 1)
            End If

            intStop = First_Int - intStopLoop * Second_Int
            First_Int = Second_Int
            Second_Int = intStop
        Loop

        ' First_Int holds the last nonzero remainder, which is the divisor.
        Return First_Int

    End Function

    ''' <summary>
    ''' Returns the index of an excel column corresponding to its column letters.
    ''' </summary>
    ''' <param name="str">string with excel column letter</param>
    ''' <returns>index of excel column, "A" is 1, Z is 26, AA is 27, AZ is 52 , BA is 53, and etc.</returns>
    ''' <remarks></remarks>
    Public Function GetIndex(ByVal str As String) As Double
        ' Upper-casing makes "ab" and "AB" map to the same index.
        str = str.ToUpper
        Dim i, index As Double
        index = 0

        For i = str.Length - 1 To 0 Step -1
            ' This is base 26 with A as 1 and no zero digit. For example, "AB" = 26*1 + 2 = 28.
            ' Only letters A to Z give meaningful values.
            index += 26 ^ (str.Length - i - 1) * (Asc(str.Chars(i)) - 65 + 1)
        Next

        Return index
    End Function

    ''' <summary>
    ''' Returns a character position corresponding to a certain column number
    ''' </summary>
    ''' <param name="index">the index of an excel column</param>
    ''' <returns>string with excel column letter, such as "A", "Z", "AA", "AB", and etc.</returns>
    ''' <remarks></remarks>
    Public Function GetLetter(ByVal index As Double) As String

        ' index must be at least 1; 0 would give "@".
        If index <= 26 Then
            GetLetter = Chr(index + 64)
        Else
            If Not index Mod 26 = 0 Then
                ' For example, 28 gives 28 \ 26 = 1 ("A") and 28 Mod 26 = 2 ("B"), so the result
                ' is "AB".
                GetLetter = GetLetter(index \ 26) & GetLetter(index Mod 26)
            Else
                ' A multiple of 26 has no zero digit, so the quotient gives up one and the last
                ' letter is Z. For example, 52 gives "AZ" and 702 gives "ZZ".
                GetLetter = GetLetter(index \ 26 - 1) & GetLetter(26)
            End If

        End If

    End Function

    ''' <summary>
    ''' Get setting value of decimal
    ''' </summary>
    ''' <returns>setting value of decimal</returns>
    ''' <remarks></remarks>
    Public Function GetDecimal() As Integer
        On Error GoTo L0
        Dim strDecimal As String

        ' A missing setting reads as "" and falls back to 4.
        strDecimal = GetSetting("ALDERIO", "SETTING", "DECIMAL", "")
        If Trim(strDecimal) <> "" And IsNumeric(Trim(strDecimal)) Then
            ' IsNumeric accepts fractions, and CInt rounds them.
            GetDecimal = CInt(strDecimal)
        Else
            GetDecimal = 4
        End If
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' error handler
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Exit Function
L0:
1:
        ' The value falls back to 4 on any error, including a setting too large for Integer.
        GetDecimal = 4
    End Function

    ''' <summary>
    ''' Gets unique numbers for Processing Time Evaluation
    ''' </summary>
    ''' <param name="dataarray">Array of data</param>
    ''' <returns>Array of unique numbers, Double</returns>
    ''' <remarks></remarks>
    Public Function GetUniqueX(ByVal dataarray() As Double) As Double()

        'Variables
        Dim i As Double
        Dim j As Integer

        Dim uniquearray(1) As Double
        ' The input must have at least slot 1. Slot 0 is ignored, and values keep the order of
        ' their first occurrence.
        uniquearray(1) = dataarray(1)
        i = 1
        For j = 2 To UBound(dataarray)
            For ua As Integer = 1 To UBound(uniquearray)
                ' Doubles are compared exactly, so values that differ only by rounding count as
                ' distinct.
                If dataarray(j) = uniquearray(ua) Then GoTo NextJ
            Next ua
            i = i + 1
            ReDim Preserve uniquearray(i)
            uniquearray(i) = dataarray(j)
NextJ:
        Next j

        GetUniqueX = uniquearray

    End Function

    ''' <summary>
    ''' Gets unique names (or Strings) for Processing Time Evaluation
    ''' </summary>
    ''' <param name="dataarray">Array of data</param>
    ''' <returns>Array of unique numbers, string</returns>
    ''' <remarks></remarks>
    Public Function GetUniqueX_S(ByVal dataarray() As String) As String()

        'Variables
        Dim i As Double
        Dim j As Integer

        Dim uniquearray(1) As String
        uniquearray(1) = dataarray(1)
        i = 1
        For j = 2 To UBound(dataarray)
            For ua As Integer = 1 To UBound(uniquearray)
                If dataarray(j) = uniquearray(ua) Then GoTo NextJ
            Next ua
            i = i + 1
            ReDim Preserve uniquearray(i)
            uniquearray(i) = dataarray(j)
NextJ:
        Next j

        GetUniqueX_S = uniquearray

    End Function

    ''' <summary>
    ''' Get the unique numbers of an array
    ''' </summary>
    ''' <param name="dataarray">Array of data</param>
    ''' <returns>Array of unique numbers, Double</returns>
    ''' <remarks></remarks>
    Public Function GetUniqueXs_S(ByVal dataarray(,) As String) As String()

        'Variables
        Dim i As Double
        Dim j As Integer

        Dim uniquearray(1) As String
        uniquearray(1) = dataarray(1, 1)
        i = 1
        ' UBound of a 2-D array is the row bound. Only column 1 is scanned.
        For j = 2 To UBound(dataarray)
            For ua As Integer = 1 To UBound(uniquearray)
                If dataarray(j, 1) = uniquearray(ua) Then GoTo NextJ
            Next ua
            i = i + 1
            ReDim Preserve uniquearray(i)
            uniquearray(i) = dataarray(j, 1)
NextJ:
        Next j

        GetUniqueXs_S = uniquearray

    End Function

    ''' <summary>
    ''' Gets the rank of an array
    ''' </summary>
    ''' <param name="dataarray">Array of data</param>
    ''' <param name="Rank">The rank of the array (Previously Calculated)</param>
    ''' <param name="AveTies">Option to specify where to average a rank of ties.</param>
    ''' <remarks></remarks>
    Public Sub GetRankofArray(ByVal dataarray() As Double, ByRef Rank() As Double, ByVal AveTies As Boolean)

        Dim unsortdata(UBound(dataarray)), tevR(UBound(dataarray)) As Double
        Dim i As Integer
        Dim sortdata() As Double = CType(dataarray.Clone, Double())

        For i = 1 To UBound(dataarray)
            tevR(i) = i
            unsortdata(i) = i
        Next i

        ' Elements 1 to UBound are sorted together with their original positions in tevR, and slot
        ' 0 is left out. After this, unsortdata(i) = i is the rank of the i-th smallest value.
        Array.Sort(sortdata, tevR, 1, UBound(sortdata))

        ' Without averaging, tied values get distinct ranks. Array.Sort is not stable, so their
        ' relative order is not guaranteed.
        If AveTies Then
            Dim tevsortdata(UBound(sortdata)) As Double
            Dim j As Integer
            Dim cnt, cnt2 As Double
            For i = 1 To UBound(sortdata)
                If i > 1 Then
                    ' Later members of a run were already filled when the run started, so they are
                    ' skipped.
                    If sortdata(i) = sortdata(i - 1) Then GoTo Cont
                End If
                cnt = 0
                cnt2 = 0
                ' The data is sorted, so the run of equal values ends at the first different one.
                ' cnt is the run length and cnt2 is the sum of its positions.
                For j = i To UBound(sortdata)
                    If sortdata(i) = sortdata(j) Then
                        cnt = cnt + 1
                        cnt2 = cnt2 + unsortdata(j)
                    Else
                        Exit For
                    End If
                Next j
                ' Every member of a tie gets the mean of its positions. For 10, 20, 20, 30 the two
                ' 20s share positions 2 and 3 and both get 2.5.
                If cnt > 1 Then
                    Dim k As Double
                    For k = i To i + cnt - 1
                        tevsortdata(k) = cnt2 / cnt
                    Next k
                Else
                    tevsortdata(i) = unsortdata(i)
                End If
Cont:
            Next

            unsortdata = CType(tevsortdata.Clone, Double())

        End If


        ' Sorting the original positions back into order carries each rank to the slot of its
        ' value. For example, 30, 10, 20 at slots 1 to 3 give ranks 3, 1, 2.
        Array.Sort(tevR, unsortdata, 1, UBound(tevR))
        ' Rank receives a new array whose slot 0 holds 0.
        Rank = CType(unsortdata.Clone, Double())


    End Sub

    ''' <summary>
    ''' Validate a numeric array
    ''' </summary>
    ''' <param name="dataarray">Data to be validated</param>
    ''' <returns>True if the input is validated, False if validation is failed</returns>
    ''' <remarks></remarks>
    Public Function ValidateArray(ByVal dataarray() As Double) As Boolean
        Dim intTemp As Long
        On Error GoTo L0
        ' A Nothing array, such as ReadDouble returns for an empty column, gives False.
        If IsArray(dataarray) Then
            intTemp = UBound(dataarray)
            ValidateArray = True
        End If
        Exit Function
L0:
123:
        ValidateArray = False
        Exit Function
    End Function

    ''' <summary>
    ''' Validate a string array
    ''' </summary>
    ''' <param name="dataarray">Data to be validated</param>
    ''' <returns>True if the input is validated, False if validation is failed</returns>
    ''' <remarks></remarks>
    Public Function ValidateArray_S(ByVal dataarray() As String) As Boolean
        Dim intTemp As Long
        On Error GoTo L0
        If IsArray(dataarray) Then
            intTemp = UBound(dataarray)
            ValidateArray_S = True
        End If
        Exit Function
L0:
123:
        ValidateArray_S = False
        Exit Function
    End Function

    ''' <summary>
    ''' Validate a numeric array
    ''' </summary>
    ''' <param name="dataarray">Data to be validated</param>
    ''' <returns>True if the input is validated, False if validation is failed</returns>
    ''' <remarks></remarks>
    Public Function ValidateArrays(ByVal dataarray(,) As Double) As Boolean
        Dim intTemp As Long
        On Error GoTo L0
        If IsArray(dataarray) Then
            intTemp = UBound(dataarray)
            ValidateArrays = True
        End If
        Exit Function
L0:
123:
        ValidateArrays = False
        Exit Function
    End Function

    ''' <summary>
    ''' Validate a string array
    ''' </summary>
    ''' <param name="dataarray">Data to be validated</param>
    ''' <returns>True if the input is validated, False if validation is failed</returns>
    ''' <remarks></remarks>
    Public Function ValidateArrays_S(ByVal dataarray(,) As String) As Boolean
        Dim intTemp As Long
        On Error GoTo L0
        If IsArray(dataarray) Then
            intTemp = UBound(dataarray)
            ValidateArrays_S = True
        End If
        Exit Function
L0:
123:
        ValidateArrays_S = False
        Exit Function
    End Function

#End Region

End Module
