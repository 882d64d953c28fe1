''' <summary>
''' Every member is Shared, so the error log, the bad data value and the power-of-two table are one
''' set of values for the whole process. Initialize must run before use. Until then the bad data
''' value holds the Double default and the power table is all zeros.
''' </summary>
Public Class MatrixLibVb
    '====================================================================
    '	The purpose of this library is to enhance code readability by 
    '	replacing inline computations with intuitive function calls.
    '	One of the goals of the library is to make usage as intuitive to
    '	users as possible.
    '	The error counter, the error messages and the bad data value
    '	shouldn't be modified directly. They are thus declared private.
    '
    ' 	//////////////
    '	Error handling
    '	//////////////
    '
    '	Any error occurence within a function triggers a call to ReportError().
    '	This function stores the error message and the function source.
    '
    ' //////////////////
    ' CLASS_LEVEL DATA
    ' /////////////////
    Private Const DEF_BAD_VAL As Double = -1.1E+100           'Default "BadDataValue"
    ''' <summary>
    ''' Only Initialize sets this to DEF_BAD_VAL, and SetBadDataVal can replace it. A failing
    ''' routine copies the value current at that moment into its result, so changing it later does
    ''' not alter results already returned.
    ''' </summary>
    Private Shared mfBadDataVal As Double              'Holds present "BadDataValue"
    ''' <summary>
    ''' Only ReportError raises this count. Only ResetErrors and GetRecentMessageAndSource (with the
    ''' decrement flag) lower it. The solvers read it before and after a call, and a rise is their
    ''' only sign that a callee failed.
    ''' </summary>
    Private Shared mnErrCount As Integer               'Holds present error count
    ''' <summary>
    ''' After ReportError, this array and msErrSrc hold exactly mnErrCount entries. After
    ''' ResetErrors they hold one empty slot. Message and source at the same index always belong to
    ''' the same error.
    ''' </summary>
    Private Shared msErrMessage() As String              'Holds present error messages
    Private Shared msErrSrc() As String                  'Holds present error sources
    Private Shared RandNorm_flag As Boolean            'flag used by RandNorm()
    Private Shared RandNorm_gset As Double             'value to save in RandNorm()


    ' /////////////////////
    ' INCREMENT/DECREMENT
    ' /////////////////////
    ' Dangerous if i value is too big, since
    ' we don't check wether n went out of bounds
    Private Shared Sub INC(ByRef n As Integer, ByVal i As Integer)
        n += i
    End Sub		'increment
    Private Shared Sub DEC(ByRef n As Integer, ByVal i As Integer)
        n -= i
    End Sub		    'decrement
    Private Shared Sub INCL(ByRef n As Long, ByVal i As Long)
        n += i
    End Sub		    'increment
    Private Shared Sub DECL(ByRef n As Long, ByVal i As Long)
        n -= i
    End Sub		    'decrement
    Private Shared Sub INCX(ByRef n As Double, ByVal i As Double)
        n += i
    End Sub	    'increment
    Private Shared Sub DECX(ByRef n As Double, ByVal i As Double)
        n -= i
    End Sub	    'decrement

    ' //////////////
    ' ERROR HANDLER
    ' //////////////

    Public Shared Sub ResetErrors()
        'Resets all error entries. So, GetErrorCount() = 0
        '
        mnErrCount = 0 'Reset error counter
        ' Upper bound 0 leaves each array with one empty slot. ReportError writes at index
        ' mnErrCount, so its first call fills that slot.
        ReDim msErrMessage(mnErrCount) : ReDim msErrSrc(mnErrCount) 'Redim error arrays
    End Sub

    Public Shared Function GetErrorCount() As Integer
        'Returns the error count
        Return mnErrCount
    End Function

    ''' <summary>
    ''' Grows both arrays by one, writes at index mnErrCount, then bumps the count. Source and
    ''' message therefore stay paired by index.
    ''' </summary>
    Private Shared Sub ReportError(ByVal sMessage As String, ByVal sSource As String)
        'Stores the error message and its source
        '
        'ReDim Preserve to the current size +1 for both error arrays
        ReDim Preserve msErrMessage(mnErrCount) : ReDim Preserve msErrSrc(mnErrCount)
        msErrMessage(mnErrCount) = sMessage : msErrSrc(mnErrCount) = sSource	'Report error
        INC(mnErrCount, 1)   'Bump error count
    End Sub

    ''' <summary>
    ''' An empty log returns False with both strings set to "". With the decrement flag the count
    ''' drops by one per call but never below 1, so once one entry is left, repeated calls keep
    ''' returning that first error. Lowering the count also changes what later before/after count
    ''' comparisons in the solvers see.
    ''' </summary>
    Public Shared Function GetRecentMessageAndSource(ByRef sErrMsg As String, ByRef sErrSrc As String, ByVal bDecrementErrMessageIndex As Boolean) As Boolean
        'Check for some errors. Return true if there is an error stored
        '
        sErrMsg = "" : sErrSrc = "" 'Init returned values
        ' This assignment is the return value. When an entry exists the function reaches End
        ' Function and returns True.
        GetRecentMessageAndSource = True 'Assume success
        If mnErrCount <= 0 Then Return False
        sErrMsg = msErrMessage(mnErrCount - 1)        'Get last error message
        sErrSrc = msErrSrc(mnErrCount - 1)            'Get last error source
        ' The entry above the new count is not cleared. The next ReportError overwrites it.
        If bDecrementErrMessageIndex AndAlso mnErrCount > 1 Then DEC(mnErrCount, 1)  'Decrement error count

    End Function

    ''' <summary>
    ''' The array gets mnErrCount + 1 slots, and the last one is left Nothing. An empty log gives a
    ''' single Nothing slot.
    ''' </summary>
    Public Shared Sub GetErrorMessages(ByRef sMsgArr() As String)
        'Returns all the error messages current stored
        'Up to now, they have not been deleted
        '
        ReDim sMsgArr(mnErrCount) 'Initialize return array size
        For i As Integer = 0 To mnErrCount - 1 'Retrieve error messages
            sMsgArr(i) = msErrMessage(i)
        Next
    End Sub

    ''' <summary>
    ''' Same sizing as GetErrorMessages: one trailing Nothing slot. Index i here pairs with index i
    ''' there.
    ''' </summary>
    Public Shared Sub GetErrorSources(ByRef sMsgSrc() As String)
        'Returns all the error sources
        '
        ReDim sMsgSrc(mnErrCount) 'Initialize return array size
        For i As Integer = 0 To mnErrCount - 1 'Retrieve error sources
            sMsgSrc(i) = msErrSrc(i)
        Next
    End Sub

    Public Shared Function GetBadDataVal() As Double
        'Get bad data value
        '
        Return mfBadDataVal
    End Function

    'Set bad data value
    Public Shared Function SetBadDataVal(ByVal X As Double) As Double
        'Sets a bad data value to X
        'GetBadDataVal() can be used to retrieve old value before setting
        Dim fBadDataValueOld As Double = mfBadDataVal 'Store old value
        ' The previous value is returned so a caller can restore it later. Only failures after
        ' this call use the new marker. Numbers already written into result arrays keep the marker
        ' they got.
        mfBadDataVal = X 'Set bad data value
        Return fBadDataValueOld 'Return old data
    End Function

    Private Shared Function Max(ByVal X As Double, ByVal Y As Double) As Double
        'Same functionality as Math.Max excepts that is less general
        If X > Y Then Max = X Else Max = Y
    End Function

    'This function is not generalized to any power. The required power
    'value has to be known at compile time. If is not, use Math.Pow()
    Private Shared Function Square(ByVal X As Double) As Double
        'More efficient way to square values than Math.Pow()
        Return X * X
    End Function

	''' <summary>
	''' Sign(3, -0.5) = -3 and Sign(-3, 2) = 3. A zero second argument counts as positive, so
	''' Sign(3, 0) = 3. A zero diagonal in QrDecomp therefore still yields a nonzero shift.
	''' </summary>
	Private Shared Function Sign(ByVal A As Double, ByVal B As Double) As Double
        'Multiplies the magnitude of the first argument by the sign of the second argument
        Return If(B >= 0, Math.Abs(A), -Math.Abs(A))
    End Function


    Private Shared Sub Swap(ByRef X As Double, ByRef Y As Double)
        'What could be simpler ... 
        Dim fTemp As Double = X : X = Y : Y = fTemp 'Temp storage on real value
    End Sub
    ' private shared const array for setting/retrieving bits in this class
    Private Shared m_lPower2(31) As Long

    ''' <summary>
    ''' Treats lThis as an unsigned 32-bit value held in a Long and moves its bits towards bit 31.
    ''' Example: RShift(3, 2) = 12. Bits pushed past bit 31 are dropped. Any lBits above 31 gives 0,
    ''' and zero or negative lBits returns lThis unchanged.
    ''' </summary>
    Public Shared Function RShift(ByVal lThis As Long, ByVal lBits As Long) As Long
        ' shift by lBits bits (multiplies by 2^lBits, keeping 32 bits)
        Dim lTemp As Long
        lTemp = 0
        If lBits <= 0 Then
            lTemp = lThis
        Else
            If lBits <= 63 Then
                If lBits <= 31 Then
                    ' Bit 31 - lBits is the one that lands on bit 31. It is masked off before the
                    ' multiply, keeping the product below 2^31, then put back with Or. Example:
                    ' RShift(2^30, 1) = 2147483648.
                    If (lThis And m_lPower2(31 - lBits)) <> m_lPower2(31 - lBits) Then
                        ' no loss of bits
                        lTemp = (lThis And (m_lPower2(31 - lBits) - 1)) * m_lPower2(lBits)
                    Else
                        ' bits will be lost
                        lTemp = ((lThis And (m_lPower2(31 - lBits) - 1)) * m_lPower2(lBits) Or m_lPower2(31))
                    End If
                Else
                    ' all bits are lost
                    lTemp = 0
                End If
            End If
        End If
        Return lTemp
    End Function


    ''' <summary>
    ''' Treats lThis as an unsigned 32-bit value and moves its bits towards bit 0. Example:
    ''' LShift(12, 2) = 3. A set bit 31 is cleared before the integer division and re-added as bit
    ''' 31 - lBits, so LShift(2147483648, 1) = 1073741824. Any lBits above 31 gives 0.
    ''' </summary>
    Public Shared Function LShift(ByVal lThis As Long, ByVal lBits As Long) As Long
        ' shift by lBits bits (divides by 2^lBits, keeping 32 bits)
        Dim lTemp As Long
        lTemp = 0
        If lBits <= 0 Then
            lTemp = lThis
        Else
            If lBits <= 63 Then
                If lBits <= 31 Then
                    If (lThis And m_lPower2(31)) <> m_lPower2(31) Then
                        ' top bit clear
                        lTemp = lThis \ m_lPower2(lBits)
                    Else
                        ' top bit set
                        lTemp = (lThis And &H7FFFFFFF) \ m_lPower2(lBits) Or m_lPower2(31 - lBits)
                    End If
                Else
                    ' all bits are lost
                    lTemp = 0
                End If
            End If
        End If
        LShift = lTemp
    End Function

    ''' <summary>
    ''' Must run before RShift or LShift, and Initialize calls it. Entry k holds 2^k. While the
    ''' table is all zeros, LShift divides by 0 and the integer division throws
    ''' DivideByZeroException.
    ''' </summary>
    Public Shared Sub InitShiftData()
        ' set powers of 2 for this class
        m_lPower2(0) = 1
        m_lPower2(1) = 2
        m_lPower2(2) = 4
        m_lPower2(3) = 8
        m_lPower2(4) = 16
        m_lPower2(5) = 32
        m_lPower2(6) = 64
        m_lPower2(7) = 128
        m_lPower2(8) = 256
        m_lPower2(9) = 512
        m_lPower2(10) = 1024
        m_lPower2(11) = 2048
        m_lPower2(12) = 4096
        m_lPower2(13) = 8192
        m_lPower2(14) = 16384
        m_lPower2(15) = 32768
        m_lPower2(16) = 65536
        m_lPower2(17) = 131072
        m_lPower2(18) = 262144
        m_lPower2(19) = 524288
        m_lPower2(20) = 1048576
        m_lPower2(21) = 2097152
        m_lPower2(22) = 4194304
        m_lPower2(23) = 8388608
        m_lPower2(24) = 16777216
        m_lPower2(25) = 33554432
        m_lPower2(26) = 67108864
        m_lPower2(27) = 134217728
        m_lPower2(28) = 268435456
        m_lPower2(29) = 536870912
        m_lPower2(30) = 1073741824
        m_lPower2(31) = 2147483648
    End Sub

    ' //////////////
    '  MATCOMPARE/MATCOPY
    ' //////////////
    Public Shared Function isFullOfEqualTo(ByVal A(,) As Double, ByVal fValue As Double) As Boolean   'Checks if the whole matrix equals to fValue
        ' A matrix with no rows or columns makes this check and the four below return True,
        ' because the loops never run. A NaN element fails this equality test for any fValue, NaN
        ' included. NaN elements pass the four ordering checks, because every comparison with NaN
        ' is False.
        For iRow As Integer = 0 To A.GetUpperBound(0)
            For iCol As Integer = 0 To A.GetUpperBound(1)
                If fValue <> A(iRow, iCol) Then Return False
            Next iCol
        Next iRow
        Return True
    End Function

    Public Shared Function isFullOfEqOrGreaterThan(ByVal A(,) As Double, ByVal fValue As Double) As Boolean   'Checks if every element is >= fValue
        For iRow As Integer = 0 To A.GetUpperBound(0)
            For iCol As Integer = 0 To A.GetUpperBound(1)
                If A(iRow, iCol) < fValue Then Return False
            Next iCol
        Next iRow
        Return True
    End Function

    Public Shared Function isFullOfGreaterThan(ByVal A(,) As Double, ByVal fValue As Double) As Boolean   'Checks if every element is > fValue
        For iRow As Integer = 0 To A.GetUpperBound(0)
            For iCol As Integer = 0 To A.GetUpperBound(1)
                If A(iRow, iCol) <= fValue Then Return False
            Next iCol
        Next iRow
        Return True
    End Function

    Public Shared Function isFullOfEqOrLessThan(ByVal A(,) As Double, ByVal fValue As Double) As Boolean   'Checks if every element is <= fValue
        For iRow As Integer = 0 To A.GetUpperBound(0)
            For iCol As Integer = 0 To A.GetUpperBound(1)
                If A(iRow, iCol) > fValue Then Return False
            Next iCol
        Next iRow
        Return True
    End Function

    Public Shared Function isFullOfLess(ByVal A(,) As Double, ByVal fValue As Double) As Boolean   'Checks if every element is < fValue
        For iRow As Integer = 0 To A.GetUpperBound(0)
            For iCol As Integer = 0 To A.GetUpperBound(1)
                If A(iRow, iCol) >= fValue Then Return False
            Next iCol
        Next iRow
        Return True
    End Function

    ''' <summary>
    ''' ReDim without Preserve discards the target's old contents, so every element is 0.0. Only the
    ''' shape is matched.
    ''' </summary>
    Public Shared Sub MatchMatDim(ByRef SourceMat As Double(,), ByRef TargetMat As Double(,))
        'Changes the TargetMat dimension to match the SourceMat dimensions
        '
        ReDim TargetMat(SourceMat.GetUpperBound(0), SourceMat.GetUpperBound(1)) 'Set target matrix dimension
    End Sub

    Public Shared Sub MatchVectDim(ByRef SourceVect As Double(), ByRef TargetVect As Double())
        'Changes the TargetVect dimension to match the SourceVect dimensions
        ReDim TargetVect(SourceVect.GetUpperBound(0)) 'Set target lengh
    End Sub

    ''' <summary>
    ''' TargetMat is rebound to a new array, and any other reference to the old target keeps the old
    ''' data. A Nothing source throws before the ReDim, so the target stays as it was and only the
    ''' message is logged.
    ''' </summary>
    Public Shared Sub DuplicateMat(ByRef SourceMat As Double(,), ByRef TargetMat As Double(,))
        'Resize the target matrix dimension to match the source matrix dimension
        'Then it duplicates the source matrix in the target matrix
        '
        Try
            ReDim TargetMat(SourceMat.GetUpperBound(0), SourceMat.GetUpperBound(1)) 'Reset dimensions
            For iRow As Integer = 0 To SourceMat.GetUpperBound(0) 'Copy matrix
                For iCol As Integer = 0 To SourceMat.GetUpperBound(1)
                    TargetMat(iRow, iCol) = SourceMat(iRow, iCol)
                Next iCol
            Next iRow
        Catch e As Exception
            ReportError(e.Message, "DuplicateMat")
        End Try
    End Sub

    Public Shared Sub DuplicateVector(ByRef SourceVect As Double(), ByRef TargetVect As Double())
        'Resize the target vector with the source vector dimension
        'Then it duplicates the source vector in the target vector
        '
        Try
            Dim nCount As Integer = SourceVect.GetUpperBound(0) + 1
            ReDim TargetVect(nCount - 1)        'Change length
            For i As Integer = 0 To nCount - 1  'Copy vector values
                TargetVect(i) = SourceVect(i)
            Next
        Catch e As Exception
            ReportError(e.Message, "DuplicateVect")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike DuplicateMat, this does not resize the target. If the target is smaller, the copy
    ''' stops at the first out-of-range element with the earlier elements already written, and the
    ''' exception message is logged.
    ''' </summary>
    Public Shared Sub MatCopy(ByRef SourceMat As Double(,), ByRef TargetMat As Double(,))
        ' Copy one matrix into another.
        ' TargetMat must already be dimensioned.
        Try
            Dim nRows As Integer = SourceMat.GetUpperBound(0) + 1
            Dim nCols As Integer = SourceMat.GetUpperBound(1) + 1
            For iRow As Integer = 0 To nRows - 1 'Copy matrix values
                For iCol As Integer = 0 To nCols - 1
                    TargetMat(iRow, iCol) = SourceMat(iRow, iCol)
                Next iCol
            Next iRow
        Catch e As Exception 'Error
            ReportError(e.Message, "MatCopy")
        End Try
    End Sub

    ''' <summary>
    ''' Only the source start and counts are validated. Target positions and the source's upper
    ''' bounds are checked by the array accesses, so a failure partway leaves a partly copied block
    ''' and logs the message. Example: nRowStart = 1, nNumRows = 2, nRowStartTarg = 0 copies source
    ''' rows 1 and 2 into target rows 0 and 1.
    ''' </summary>
    Public Shared Sub MatPartialCopy(ByRef SourceMat As Double(,), ByRef TargetMat As Double(,), ByVal nRowStart As Integer, ByVal nNumRows As Integer, ByVal nColStart As Integer, ByVal nNumCols As Integer, ByVal nRowStartTarg As Integer, ByVal nColStartTarg As Integer)
        'This function performs a partial copy of SourceMat to the TargetMat.
        'A partial copy is defined as:
        '....Takes a block of SourceMat, delimited by the params, starting at position(nRowStart,nColStart) and of width nNumRows, nNumCols
        '....Puts this block in the TargetMat, starting at position(nRowStartTarg, nColStartTarg)
        '
        Try
            Dim nRowIndexLast As Integer = nRowStart + nNumRows - 1
            Dim nColIndexLast As Integer = nColStart + nNumCols - 1
            ' Zero or negative counts, or a negative start, are logged as "Invalid indices" and
            ' nothing is copied.
            If (nRowStart >= 0 AndAlso nNumRows >= 1 AndAlso nRowIndexLast >= 0) _
            AndAlso (nColStart >= 0 AndAlso nNumCols >= 1 AndAlso nColIndexLast >= 0) Then
                'We assume lots of dimensionning has been done before hand
                Dim nRowTarg As Integer = nRowStartTarg
                For nRowSource As Integer = nRowStart To nRowIndexLast
                    Dim nColTarg As Integer = nColStartTarg
                    For nColSource As Integer = nColStart To nColIndexLast
                        TargetMat(nRowTarg, nColTarg) = SourceMat(nRowSource, nColSource) 'Copy
                        nColTarg += 1   'Increment target index
                    Next nColSource
                    nRowTarg += 1		'Increment target index
                Next nRowSource
            Else
                ReportError("Invalid indices", "MatPartialCopy")
            End If
        Catch e As Exception
            ReportError(e.Message, "MatPartialCopy")
        End Try
    End Sub

    ''' <summary>
    ''' Same contract as MatPartialCopy in one dimension. nFirstTarg is ByVal, so advancing it does
    ''' not move the caller's index. Example: nFirst = 2, nNumElems = 3, nFirstTarg = 0 copies
    ''' source 2..4 into target 0..2.
    ''' </summary>
    Public Shared Sub CopySomeVectElemnts(ByRef SourceVect As Double(), ByRef TargetVect As Double(), ByVal nFirst As Integer, ByVal nNumElems As Integer, ByVal nFirstTarg As Integer)
        'This function takes a block in the SourceVect, delimited by nFirst, nNumElems, and copies it
        'in a block of the TargetVect, starting at nFirstTarg.
        'All dimensionnings are made prior to the call
        '
        Try
            Dim nMax As Integer = nFirst + nNumElems - 1
            If nFirst >= 0 AndAlso nNumElems >= 1 AndAlso nMax >= 0 Then	'bounds check
                'We assume lots of dimensionning has been done before hand
                For i As Integer = nFirst To nMax 'Copy
                    TargetVect(nFirstTarg) = SourceVect(i)
                    nFirstTarg += 1	'Increment target index
                Next
            Else
                ReportError("Invalid indices", "CopySomeVectElemnts")
            End If

        Catch e As Exception
            ReportError(e.Message, "CopySomeVectElemnts")
        End Try
    End Sub

    ' //////////////
    ' MATFIND
    ' //////////////
    Public Shared Function VectorFindVal(ByVal AVect As Double(), ByVal SearchVal As Double, ByVal MinDiff As Double, ByVal nFirst As Integer) As Integer
        'Returns the index of the first item in a vector which is almost equal to SearchVal
        'means that : System.Math.Abs(AVect(nIndex) - SearchVal) < MinDiff
        'Return -1 if nothing matches
        '
        If nFirst < 0 Then nFirst = 0 'Begin work here
        ' The test is strict, so MinDiff = 0 never matches, not even an exact hit; an exact value
        ' needs MinDiff > 0. A NaN element never matches. A negative nFirst starts at 0, and an
        ' nFirst past the end returns -1.
        For iIndex As Integer = nFirst To AVect.Length - 1 'Locate item
            If System.Math.Abs(AVect(iIndex) - SearchVal) < MinDiff Then Return iIndex
        Next iIndex
        Return -1 'Not found
    End Function

    Public Shared Function VectorFindValRev(ByVal AVect As Double(), ByVal SearchVal As Double, ByVal MinDiff As Double, ByVal nFirst As Integer) As Integer
        'Returns the index of the last item in a vector which is almost equal to SearchVal
        'means that : System.Math.Abs(AVect(nIndex) - SearchVal) < MinDiff
        'Return -1 if nothing matches
        '
        If nFirst > AVect.Length - 1 Then nFirst = AVect.Length - 1 'Begin work here.
        ' An nFirst past the end is clamped to the last index, and a negative nFirst returns -1
        ' without looking. Because the scan runs downwards, the hit is the highest matching index
        ' at or below nFirst.
        For iIndex As Integer = nFirst To 0 Step -1 'Locate item
            If System.Math.Abs(AVect(iIndex) - SearchVal) < MinDiff Then Return iIndex
        Next iIndex
        Return -1 'Not found
    End Function

    Public Shared Function MatFindValByRows(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        'Returns the indexes if the entry A(nRow, nCol) wher A(nRow, nCol) is almost equal to the SearchVal
        'means that : System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff
        'The search is made by incrementing first the Row
        'Return true if found. RowFound and ColFound are returned in this case.
        '
        If StartRow < 0 Then StartRow = 0 'Begin work here
        If StartCol < 0 Then StartCol = 0 'Begin work here
        ' Search order: first the rest of StartRow from StartCol rightwards, then column by column
        ' from column 0, looking only at rows below StartRow. Entries in StartRow left of StartCol
        ' and all rows above StartRow are never looked at. Example: on a 3x3 matrix starting at
        ' (1, 2), the order is (1,2), (2,0), (2,1), (2,2).
        For nCol As Integer = StartCol To A.GetUpperBound(1) 'Locate items
            If System.Math.Abs(A(StartRow, nCol) - SearchVal) < MinDiff Then RowFound = StartRow : ColFound = nCol : Return True
        Next nCol
        For nCol As Integer = 0 To A.GetUpperBound(1) 'Locate items
            For nRow As Integer = StartRow + 1 To A.GetUpperBound(0)
                If System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then RowFound = nRow : ColFound = nCol : Return True
            Next nRow
        Next nCol
        RowFound = -1 : ColFound = -1 'Reset returned vale
        Return False 'Entry not found
    End Function

    Public Shared Function MatFindValByRowsRev(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        'Returns the indexes if the entry A(nRow, nCol) where A(nRow, nCol) is almost equal to the SearchVal
        'means that : System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff
        'The search is reverse, meaning that (StartRow, StartCol) is the start of a backward search
        'Return true if found. RowFound and ColFound are returned in this case.
        '
        If StartRow > A.GetUpperBound(0) Then StartRow = A.GetUpperBound(0) 'Begin work here
        If StartCol > A.GetUpperBound(1) Then StartCol = A.GetUpperBound(1) 'Begin work here
        ' Mirror of MatFindValByRows. First StartRow from StartCol leftwards, then columns from
        ' the last down to 0, looking only at rows above StartRow from the bottom up. Start
        ' indices above the bounds are clamped to the last row or column.
        For nCol As Integer = StartCol To 0 Step -1 'Locate items
            If System.Math.Abs(A(StartRow, nCol) - SearchVal) < MinDiff Then RowFound = StartRow : ColFound = nCol : Return True
        Next nCol
        For nCol As Integer = A.GetUpperBound(1) To 0 Step -1 'Locate items
            For nRow As Integer = StartRow - 1 To 0 Step -1
                If System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then RowFound = nRow : ColFound = nCol : Return True
            Next nRow
        Next nCol
        RowFound = -1 : ColFound = -1 'Reset returned vale
        Return False 'Entry not found
    End Function

    Public Shared Function MatFindValByCols(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        'Returns the indexes if the entry A(nRow, nCol) where A(nRow, nCol) is almost equal to the SearchVal
        'means that : System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff
        'The search is made by incrementing first the Column
        'Return true if found. RowFound and ColFound are returned in this case.
        '
        If StartRow < 0 Then StartRow = 0 'Begin work here
        If StartCol < 0 Then StartCol = 0 'Begin work here
        ' First column StartCol from StartRow downwards, then row by row from row 0, looking only
        ' at columns right of StartCol. Example: on a 3x3 matrix starting at (1, 0), the order is
        ' (1,0), (2,0), then (0,1), (0,2), (1,1), (1,2), (2,1), (2,2).
        For nRow As Integer = StartRow To A.GetUpperBound(0) 'Locate items
            If System.Math.Abs(A(nRow, StartCol) - SearchVal) < MinDiff Then RowFound = nRow : ColFound = StartCol : Return True
        Next nRow
        For nRow As Integer = 0 To A.GetUpperBound(0) 'Locate items
            For nCol As Integer = StartCol + 1 To A.GetUpperBound(1)
                If System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then RowFound = nRow : ColFound = nCol : Return True
            Next nCol
        Next nRow
        RowFound = -1 : ColFound = -1 'Reset returned vale
        Return False 'Entry not found
    End Function

    Public Shared Function MatFindValByColsRev(ByVal A(,) As Double, ByVal SearchVal As Double, ByVal StartRow As Integer, ByVal StartCol As Integer, ByRef RowFound As Integer, ByRef ColFound As Integer, ByVal MinDiff As Double) As Boolean
        'Returns the indexes if the entry A(nRow, nCol) where A(nRow, nCol) is almost equal to the SearchVal
        'means that : System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff
        'The search is reverse, meaning that (StartRow, StartCol) is the start of a backward search
        'Return true if found. RowFound and ColFound are returned in this case.
        '
        If StartRow < 0 Then StartRow = 0 'Begin work here
        If StartCol < 0 Then StartCol = 0 'Begin work here
        If StartRow > A.GetUpperBound(0) Then StartRow = A.GetUpperBound(0)
        If StartCol > A.GetUpperBound(1) Then StartCol = A.GetUpperBound(1)
        ' Column StartCol from StartRow upwards, then rows from the last down to 0, looking only
        ' at columns left of StartCol from right to left.
        For nRow As Integer = StartRow To 0 Step -1 'Locate items
            If System.Math.Abs(A(nRow, StartCol) - SearchVal) < MinDiff Then RowFound = nRow : ColFound = StartCol : Return True
        Next nRow
        For nRow As Integer = A.GetUpperBound(0) To 0 Step -1 'Locate items
            For nCol As Integer = StartCol - 1 To 0 Step -1
                If System.Math.Abs(A(nRow, nCol) - SearchVal) < MinDiff Then RowFound = nRow : ColFound = nCol : Return True
            Next nCol
        Next nRow
        RowFound = -1 : ColFound = -1 'Reset returned vale
        Return False 'Entry not found
    End Function

    ' //////////
    ' MATSWAP
    ' //////////
    Public Shared Sub MatSwapRows(ByRef A(,) As Double, ByVal Row1 As Integer, ByVal Row2 As Integer)
        'This function swaps two rows in a matrix
        'It does check the validity of the function parameters
        '
        If Row1 < 0 OrElse Row1 > A.GetUpperBound(0) OrElse Row2 < 0 OrElse Row2 > A.GetUpperBound(0) Then 'Bounds check
            ReportError("Invalid row values", "MatSwapRows")
        Else
            If Row1 = Row2 Then Exit Sub    'Exit nicely if rows are identical
            Try 'Swap
                For i As Integer = 0 To A.GetUpperBound(1)
                    Dim fTemp As Double = A(Row1, i)
                    A(Row1, i) = A(Row2, i) : A(Row2, i) = fTemp	 'Temp Storage on real value
                Next
            Catch e As Exception
                ReportError(e.Message, "MatSwapRows")
            End Try
        End If
    End Sub

    Public Shared Sub MatSwapCols(ByRef A(,) As Double, ByVal Col1 As Integer, ByVal Col2 As Integer)
        'This function swaps two Cols in a matrix
        'It does check the validity of the function parameters
        '
        If Col1 < 0 OrElse Col1 > A.GetUpperBound(1) OrElse Col2 < 0 OrElse Col2 > A.GetUpperBound(1) Then 'Bounds check
            ReportError("Invalid row values", "MatSwapCols")
        Else
            If Col1 = Col2 Then Exit Sub    'Exit nicely if cols are identical
            Try 'Swap
                For i As Integer = 0 To A.GetUpperBound(0)
                    Dim fTemp As Double = A(i, Col1)				'Temp storage on real value
                    A(i, Col1) = A(i, Col2) : A(i, Col2) = fTemp
                Next
            Catch e As Exception
                ReportError(e.Message, "MatSwapCols")
            End Try
        End If
    End Sub

    ' /////////
    ' MATSTATS
    ' /////////
    Public Shared Function MatRowSum(ByRef A(,) As Double, ByVal nRow As Integer) As Double
        'Computes sum of all elements in a given Matrix row
        'Param Check done. Returns badDataValue on error
        '
        Dim fRowSum As Double = mfBadDataVal
        Try
            ' An out-of-range index returns the bad data value without logging anything; only
            ' exceptions reach the log. The other row and column sums, the difference sums and the
            ' min/max routines below behave the same way.
            If nRow >= 0 AndAlso nRow <= A.GetUpperBound(0) Then    'Bounds check
                fRowSum = 0.0 : For i As Integer = 0 To A.GetUpperBound(1) : fRowSum += A(nRow, i) : Next               'Compute sum
            End If
        Catch e As Exception
            ReportError(e.Message, "MatRowSum")
        End Try
        Return fRowSum
    End Function

    Public Shared Function MatColSum(ByRef A(,) As Double, ByVal nCol As Integer) As Double
        'Computes sum of all elements in a given Matrix column
        'Param Check done. Returns badDataValue on error
        '
        Dim fColSum As Double = mfBadDataVal
        Try
            If nCol >= 0 AndAlso nCol <= A.GetUpperBound(1) Then    'Bounds check
                fColSum = 0.0 : For i As Integer = 0 To A.GetUpperBound(0) : fColSum += A(i, nCol) : Next               'Compute sum
            End If
        Catch e As Exception
            ReportError(e.Message, "MatColSum")
        End Try
        Return fColSum
    End Function

    Public Shared Sub MatColStats(ByRef A(,) As Double, ByVal nCol As Integer, ByRef n As Integer, ByRef Mean As Double, ByRef Sdev As Double)
        'Computes statistical attributes of a List of elements held in a Matrix Col
        'Computes count, Mean and Sdev. n is -1 on error.
        'Note: "Sdev" = Sample Deviation. Similar to StandardDeviation except that 
        'a coefficient of (n-1) is used instead of n.
        '
        Dim x, fSum, fSumSquare As Double : fSum = 0.0 : fSumSquare = 0.0 : Mean = mfBadDataVal : Sdev = mfBadDataVal : n = -1
        Try
            If nCol >= 0 AndAlso nCol <= A.GetUpperBound(1) Then 'Bounds check
                ' n counts every row of the column. Bad data markers in the column are not
                ' excluded, so they enter both sums.
                n = A.GetUpperBound(0) + 1 : fSum = 0.0 : fSumSquare = 0.0 'Start sum
                For i As Integer = 0 To A.GetUpperBound(0) 'Computes sums
                    x = A(i, nCol) : fSum += x : fSumSquare += x * x
                Next
                ' Sdev uses the one-pass form sqrt((sum of x^2 - (sum of x)^2 / n) / (n - 1)).
                ' Example: for the column 2, 4, 6, the sums are 12 and 56, so Mean = 4 and Sdev =
                ' sqrt((56 - 48) / 2) = 2. With one row the divisor is 0, and Double arithmetic gives
                ' NaN without an exception, so nothing is logged.
                Mean = fSum / n : Sdev = System.Math.Sqrt((fSumSquare - fSum * fSum / n) / (n - 1))
            End If
        Catch e As Exception
            ReportError(e.Message, "MatColStats")
        End Try
    End Sub

    Public Shared Function MatRowSumSquared(ByVal A(,) As Double, ByVal nRow As Integer) As Double
        'Computes sum of all squared elements in a given Matrix Row.
        'Param Check done. Returns badDataValue on error
        '
        Dim RowSum As Double
        RowSum = mfBadDataVal
        Try
            If nRow >= 0 AndAlso nRow <= A.GetUpperBound(0) Then	'Bounds check 
                RowSum = 0.0 : For i As Integer = 0 To A.GetUpperBound(1) : RowSum += System.Math.Pow(A(nRow, i), 2) : Next	'Compute sum
            End If
        Catch e As Exception
            ReportError(e.Message, "MatRowSumSquared")
        End Try
        Return RowSum
    End Function

    Public Shared Function MatColSumSquared(ByVal A(,) As Double, ByVal nCol As Integer) As Double
        ' Computes sum of all squared elements in a given Matrix Column.
        ' Param Check done. Returns badDataValue on error
        '
        Dim ColSum As Double

        ColSum = mfBadDataVal
        Try
            If nCol >= 0 AndAlso nCol <= A.GetUpperBound(1) Then ' bounds check
                ColSum = 0.0 : For j As Integer = 0 To A.GetUpperBound(0) : ColSum += System.Math.Pow(A(j, nCol), 2) : Next    'compute sum
            End If
        Catch e As Exception
            ReportError(e.Message, "MatColSumSquared")
        End Try
        Return ColSum
    End Function

    Public Shared Function MatSumDiffTwoCols(ByVal A(,) As Double, ByVal nCol1 As Integer, ByVal nCol2 As Integer) As Double
        'Computes for each row the difference of the elements in the two columns, and sums each difference.
        'Param Check done. Returns badDataValue on error
        Dim MatrixSumDiffTwoCols As Double
        MatrixSumDiffTwoCols = mfBadDataVal
        Try
            If (nCol1 >= 0 AndAlso nCol1 <= A.GetUpperBound(1) AndAlso nCol2 >= 0) AndAlso nCol2 <= A.GetUpperBound(1) Then 'Bounds check
                MatrixSumDiffTwoCols = 0.0 : For iRow As Integer = 0 To A.GetUpperBound(0) 'Computes sum
                    ' Each term is column nCol2 minus column nCol1, so swapping the arguments
                    ' negates the result. Example: rows (1, 4) and (2, 7) with nCol1 = 0 and nCol2
                    ' = 1 give 3 + 5 = 8.
                    MatrixSumDiffTwoCols += (A(iRow, nCol2) - A(iRow, nCol1))
                Next
            End If
        Catch e As Exception
            ReportError(e.Message, "MatSumDiffTwoCols")
        End Try
        Return MatrixSumDiffTwoCols
    End Function

    Public Shared Function MatSumDiffTwoColsSquared(ByVal A(,) As Double, ByVal nCol1 As Integer, ByVal nCol2 As Integer) As Double
        ' Computes for each row the squared difference of the elements in the two columns, and sums each difference.
        ' Param Check done. Returns badDataValue on error
        '
        Dim MatrixSumDiffTwoCols As Double

        MatrixSumDiffTwoCols = mfBadDataVal
        Try
            If nCol1 >= 0 AndAlso nCol1 <= A.GetUpperBound(1) AndAlso nCol2 >= 0 AndAlso nCol2 <= A.GetUpperBound(1) Then
                ' bounds check
                MatrixSumDiffTwoCols = 0.0 : For iRow As Integer = 0 To A.GetUpperBound(0) 'computes sum
                    ' Squaring makes the column order irrelevant here. The example above gives 9 +
                    ' 25 = 34.
                    MatrixSumDiffTwoCols += System.Math.Pow((A(iRow, nCol2) - A(iRow, nCol1)), 2)
                Next
            End If
        Catch e As Exception
            ReportError(e.Message, "MatSumDiffTwoColsSquared")
        End Try
        Return MatrixSumDiffTwoCols
    End Function

    ''' <summary>
    ''' Returns the minimum and passes the maximum back through fMax. For an out-of-range row both
    ''' stay at the bad data value. A one-element row gives min = max = that element.
    ''' </summary>
    Public Shared Function MatRowMinMax(ByRef A(,) As Double, ByVal nRow As Integer, ByRef fMax As Double) As Double
        'Gets the minimum and maximum of all elemnts in a given Matrix row
        'Param Check done. Returns badDataValue on error
        '
        Dim RowMin As Double : fMax = mfBadDataVal : RowMin = mfBadDataVal
        Try
            If (nRow >= 0 AndAlso nRow <= A.GetUpperBound(0)) Then
                ' bounds check
                RowMin = A(nRow, 0) : fMax = RowMin 'Begin work
                For i As Integer = 1 To A.GetUpperBound(1) ' store data
                    If RowMin > A(nRow, i) Then
                        RowMin = A(nRow, i)         'get minimum here 
                    End If
                    If fMax < A(nRow, i) Then
                        fMax = A(nRow, i)           'get maximum here 
                    End If
                Next
            End If
        Catch e As Exception
            ReportError(e.Message, "MatRowMinMax")
        End Try
        Return RowMin 'Return min
    End Function

    Public Shared Function MatColMinMax(ByRef A(,) As Double, ByVal nCol As Integer, ByRef fMax As Double) As Double
        'Gets the minimum and maximum of all elemnts in a given Matrix column
        'Param Check done. Returns badDataValue on error
        '
        Dim ColMin As Double
        ColMin = mfBadDataVal : fMax = mfBadDataVal
        Try
            If nCol >= 0 AndAlso nCol <= A.GetUpperBound(1) Then    'bounds check
                ColMin = A(0, nCol) : fMax = ColMin 'Start work
                For i As Integer = 1 To A.GetUpperBound(0) 'store data
                    If ColMin > A(i, nCol) Then
                        ColMin = A(i, nCol)         'get minimum here 
                    End If
                    If fMax < A(i, nCol) Then
                        fMax = A(i, nCol)         'get maximum here
                    End If
                Next
            End If
        Catch e As Exception
            ReportError(e.Message, "MatColMinMax")
        End Try
        Return ColMin 'Return min
    End Function

    Public Shared Function MatDiaglElemProduct(ByRef A(,) As Double) As Double
        'This functon takes a matrix, gets the diagonal elements and makes their product
        'For a square matrix the diagonal elements are at (i,i)
        'Return product of diagonal elements
        '
        Dim fProduct As Double = 1.0 'Default return val
        Try
            ' For a square triangular matrix, such as the U or R factor of a decomposition, this
            ' product is its determinant.
            If A.GetUpperBound(1) = A.GetUpperBound(0) Then
                For i As Integer = 0 To A.GetUpperBound(0)
                    fProduct *= A(i, i) 'Get the product
                Next
            Else 'Generalized form given from the above line of code
                'If m <> n the number of diagonal entries is the smallest number, m or n
                '
                Dim lenght As Integer = (If(UBound(A, 2) > A.GetUpperBound(0), A.GetUpperBound(0), UBound(A, 2))) + 1
                ' A rectangular matrix has only min(rows, cols) diagonal entries. Example: a 2x3
                ' matrix gives A(0,0) * A(1,1).
                For i As Integer = 0 To lenght - 1
                    For j As Integer = 0 To lenght - 1
                        If i = j Then fProduct *= A(i, j) 'Diagonal element
                    Next
                Next
            End If
        Catch e As Exception
            ReportError(e.Message, "MatDiaglElemProduct")
        End Try
        Return fProduct
    End Function

    ' ///////////////
    '  MATVECTCONVERT
    ' ///////////////
    Public Shared Sub VectToColumnMat(ByRef AVect As Double(), ByRef A As Double(,))
        'Converts a Vector to a column Mat
        '
        ReDim A(AVect.GetUpperBound(0), 0) 'Resize converted vector
        Dim iIndex As Integer = 0 'Convert Vector to Matrix
        While (iIndex < AVect.Length)
            A(iIndex, 0) = AVect(iIndex) 'Convert Vector to Matrix
            INC(iIndex, 1)
        End While

    End Sub

    Public Shared Sub VectToRowMat(ByRef AVect As Double(), ByRef A As Double(,))
        'Converts a Vector to a row Mat
        '
        ReDim A(0, AVect.GetUpperBound(0)) 'Resize converted vector
        Dim iIndex As Integer = 0 'Convert Vector to Matrix
        While (iIndex < AVect.Length)
            A(0, iIndex) = AVect(iIndex) 'Convert Vector to Matrix
            INC(iIndex, 1)
        End While
    End Sub

    ' /////////
    ' MATNORM
    ' /////////
    Public Shared Function VectNorm(ByRef AVect As Double(), ByVal P As Integer) As Double
        'This function computes a P norm from a given vector. The norm can be any integer
        '
        Dim fSum As Double = 0.0
        ' Absolute values are raised to P. Example with P = 2: (3, 4) gives (9 + 16)^(1/2) = 5.
        Dim iIndex As Integer = 0
        While iIndex < AVect.Length
            fSum += System.Math.Pow(System.Math.Abs(AVect(iIndex)), P) : INC(iIndex, 1)
        End While
        fSum = System.Math.Pow(fSum, (1.0 / P)) 'Get returned value
        Return fSum
    End Function

    Public Shared Function VectSum(ByRef AVect As Double()) As Double
        'Return the sum of all vector elements
        '
        Dim fSum As Double = 0.0
        Dim iIndex As Integer = 0
        While iIndex < AVect.Length
            fSum += AVect(iIndex) : INC(iIndex, 1)
        End While
        Return fSum
    End Function

    Public Shared Function VectSumAbsVal(ByRef AVect As Double()) As Double
        'Sums the absolute value of all vector elements
        '
        Dim fSum As Double = 0.0
        Dim iIndex As Integer = 0
        While (iIndex < AVect.Length)
            fSum += System.Math.Abs(AVect(iIndex)) : INC(iIndex, 1)
        End While
        Return fSum
    End Function

    Public Shared Function VectProd(ByRef AVect As Double()) As Double
        'Returns the product of all vector elements
        '
        Dim fProd As Double = 1.0
        ' An empty vector returns 1.0, the empty product. VectProdOfSum and the two difference
        ' products below behave the same way.
        Dim iIndex As Integer = 0
        While (iIndex < AVect.Length)
            fProd *= AVect(iIndex) : INC(iIndex, 1)
        End While
        Return fProd
    End Function

    Public Shared Function VectProdOfSum(ByRef AVect As Double(), ByVal X As Double) As Double
        'Returns the product of all (X + AVect(i)) for 0 <= i < AVect.Length
        '
        Dim fprod As Double = 1.0
        Dim iIndex As Integer = 0
        While (iIndex < AVect.Length)
            fprod *= (X + AVect(iIndex)) : INC(iIndex, 1)
        End While
        Return fprod
    End Function

    Public Shared Function VectProdOfXminusVect(ByRef AVect As Double(), ByVal X As Double) As Double
        'Returns the product of all (X - AVect(i)) for 0 <= i < AVect.Length
        '
        Dim fprod As Double = 1.0
        ' With the entries taken as roots, this evaluates the monic polynomial that has those
        ' roots at X. Example: roots (1, 2) and X = 3 give (3 - 1) * (3 - 2) = 2.
        Dim iIndex As Integer = 0
        While (iIndex < AVect.Length)
            fprod *= (X - AVect(iIndex)) : INC(iIndex, 1)
        End While
        Return fprod
    End Function

    Public Shared Function VectProdOfVectMinusX(ByRef AVect As Double(), ByVal X As Double) As Double
        'Returns the product of all (AVect(i) - X) for 0 <= i < AVect.Length
        '
        Dim fProd As Double = 1.0
        ' Each factor is the negation of the one in VectProdOfXminusVect, so for n elements the
        ' result is that product times (-1)^n. Example: (1, 2) and X = 3 give (-2) * (-1) = 2.
        Dim iIndex As Integer = 0
        While (iIndex < AVect.Length)
            fProd *= (AVect(iIndex) - X) : INC(iIndex, 1)
        End While
        Return fProd
    End Function

    Public Shared Function MatNorm(ByRef A(,) As Double, ByVal P As Integer) As Double
        'Compute a P norm for a Matrix. 
        '
        Dim fNorm As Double = 0.0 : For iRow As Integer = 0 To A.GetUpperBound(0)
            For iCol As Integer = 0 To A.GetUpperBound(1)
                fNorm += System.Math.Pow(System.Math.Abs(A(iRow, iCol)), P)
            Next
        Next
        ' This is the same P norm taken over all entries as one vector. With P = 2 it is the
        ' Frobenius norm. Example: [[1, 2], [2, 4]] gives sqrt(25) = 5.
        fNorm = System.Math.Pow(fNorm, 1.0 / P)
        Return fNorm 'Return norm
    End Function

    Public Shared Sub NormalizeVect(ByRef AVect As Double())
        'Normalize a input vector
        '
        Dim fNorm As Double = 0.0
        Dim iIndex As Integer = 0
        While iIndex < AVect.Length
            fNorm += (AVect(iIndex) * AVect(iIndex)) : INC(iIndex, 1)
        End While
        ' An all-zero vector has a zero norm, and the division below turns every entry into NaN
        ' without logging anything. Example: (3, 4) becomes (0.6, 0.8).
        fNorm = System.Math.Sqrt(fNorm)
        iIndex = 0
        While iIndex < AVect.Length
            AVect(iIndex) /= fNorm : INC(iIndex, 1)
        End While
    End Sub

    ' ////////////////////////////////////////////
    ' MATADD/MATSUB
    ' ////////////////////////////////////////////
    Public Shared Sub MatAddMat(ByRef A(,) As Double, ByRef B(,) As Double, ByRef C(,) As Double)
        'Adds two matices, A and B and return the result in C
        '
        ReDim C(A.GetUpperBound(0), A.GetUpperBound(1)) 'Set returned Mat dimension
        ' C takes A's shape only. A smaller B throws inside the loop, leaving C partly filled, and
        ' the message is logged. MatAddMat keeps that partial C. MatSubVal, MatSubMat, MatAddVal,
        ' MatMultVal, MatDivVal and MatTrans instead replace C by a 1x1 matrix holding the bad
        ' data value.
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0)         'Add every element to one another
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    C(iRow, iCol) = A(iRow, iCol) + B(iRow, iCol) 'no need to re-redimension C
                Next iCol
            Next iRow
        Catch e As Exception
            ReportError(e.Message, "MatAddMat")
        End Try
    End Sub

    Public Shared Sub MatAddMatInPlace(ByRef A(,) As Double, ByRef B(,) As Double)
        'Adds two matices, A and B and return the result in A
        '
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0)         'Add every element from one to the other
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    A(iRow, iCol) = A(iRow, iCol) + B(iRow, iCol)
                Next iCol
            Next iRow
        Catch e As Exception
            ReportError(e.Message, "MatAddMatInPlace")
        End Try
    End Sub

    'Sub Minus
    Public Shared Sub MatSubVal(ByVal X As Double, ByRef A(,) As Double, ByRef C(,) As Double)
        ' Subtract the constant X from each element of A, puts the result into C.
        ' C is redimensioned to the size of A.
        ReDim C(A.GetUpperBound(0), A.GetUpperBound(1))            'Set returned Mat dimension which is the same as A
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0)
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    C(iRow, iCol) = A(iRow, iCol) - X 'Substract a Val from a Mat. 
                Next iCol
            Next iRow
        Catch e As Exception
            ' After any exception C is a 1x1 matrix holding the bad data value. Callers can test
            ' C(0, 0) as well as the error count.
            ReDim C(0, 0) : C(0, 0) = mfBadDataVal
            ReportError(e.Message, "MatSubVal")
        End Try
    End Sub

    Public Shared Sub MatSubValInPlace(ByVal X As Double, ByRef A(,) As Double)
        ' Subtract the constant X from each element of A, puts the result back in A.
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0)
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    A(iRow, iCol) -= X	 'Substract a Val from a Mat.
                Next iCol
            Next iRow
        Catch e As Exception
            ReportError(e.Message, "MatSubValInPlace")
        End Try
    End Sub


    Public Shared Sub MatSubMat(ByRef A(,) As Double, ByRef B(,) As Double, ByRef C(,) As Double)
        ' Subtract the matrix B from A, and puts the result into C.
        '
        ReDim C(A.GetUpperBound(0), A.GetUpperBound(1)) 'Set returned Mat dimension which is the same as A
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0) 'Substract element-wise each Mat
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    C(iRow, iCol) = A(iRow, iCol) - B(iRow, iCol)
                Next iCol
            Next iRow

        Catch e As Exception
            ReDim C(0, 0) : C(0, 0) = mfBadDataVal
            ReportError(e.Message, "MatSubMat")
        End Try
    End Sub

    Public Shared Sub MatSubMatInPlace(ByRef A(,) As Double, ByRef B(,) As Double)
        ' Subtract the matrix B from A, and puts the result into A
        '
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0) 'A - B is put back in A 
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    A(iRow, iCol) -= B(iRow, iCol)
                Next iCol
            Next iRow
        Catch e As Exception
            ReportError(e.Message, "MatSubMatInPlace")
        End Try
    End Sub

    ' //////////////////////////////////////////////////
    ' MATMAT/MVADD/VVADD
    ' ///////////////////////////////////////////////////
    Public Shared Sub MatAddVal(ByRef A(,) As Double, ByVal X As Double, ByRef C(,) As Double)
        ' Add a constant to each element of a matrix.
        ' Returns the whole result in C.

        ReDim C(A.GetUpperBound(0), A.GetUpperBound(1)) 'Initialize dimensions
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0) 'Add a Val to a Mat. 
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    C(iRow, iCol) = A(iRow, iCol) + X
                Next iCol
            Next iRow
        Catch e As Exception
            ReDim C(0, 0) : C(0, 0) = mfBadDataVal : ReportError(e.Message, "MatAddVal")
        End Try
    End Sub

    Public Shared Sub MatAddValInPlace(ByRef A(,) As Double, ByVal X As Double)
        ' Add a constant to each element of a matrix.
        ' Result is put back in A
        '
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0) 'Add a Val to a Mat
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    A(iRow, iCol) += X
                Next iCol
            Next iRow
        Catch e As Exception
            ReportError(e.Message, "MatAddValInPlace") 'Report error
        End Try
    End Sub

    ''' <summary>
    ''' There is no Try here and no length check. A shorter BVect throws IndexOutOfRangeException
    ''' straight to the caller, unlogged, and extra BVect elements are ignored. VectAddScaledVect
    ''' and VectTransMultVect behave the same way.
    ''' </summary>
    Public Shared Sub VectAddVect(ByRef AVect As Double(), ByRef BVect As Double(), ByRef CVect As Double())
        ' Add vector B to A, puts the result in C
        '
        ReDim CVect(AVect.GetUpperBound(0))
        For i As Integer = 0 To AVect.GetUpperBound(0)
            CVect(i) = AVect(i) + BVect(i)
        Next
    End Sub

    Public Shared Sub VectAddScaledVect(ByRef AVect As Double(), ByVal X As Double, ByRef BVect As Double(), ByRef CVect As Double())
        ' Adds AVect to the scaled vector X * BVect, and puts the result in CVect.
        ' CVect is redimensioned to the size of AVect.
        ReDim CVect(AVect.GetUpperBound(0))
        For i As Integer = 0 To AVect.GetUpperBound(0)
            ' Example: A = (1, 2), X = 0.5 and B = (4, 6) give (3, 5).
            CVect(i) = AVect(i) + X * BVect(i)
        Next i

    End Sub

    Public Shared Function VectTransMultVect(ByRef AVect As Double(), ByRef BVect As Double()) As Double
        ' Multiplies the transpose of vector A by vector B, returns a constant.
        ' It computes the dot product
        Dim TVectMultVect As Double = 0.0

        For i As Integer = 0 To AVect.GetUpperBound(0)
            TVectMultVect += (AVect(i) * BVect(i))
        Next i

        Return TVectMultVect
    End Function

    Public Shared Sub VectMultVal(ByRef AVect As Double(), ByVal X As Double, ByRef BVect As Double())
        'Multiplies each element of vector A by the constant X, and puts the result into vector B.
        '
        ReDim BVect(AVect.GetUpperBound(0))

        For i As Integer = 0 To AVect.GetUpperBound(0)
            BVect(i) = (X * AVect(i))
        Next
    End Sub

    Public Shared Sub VectMultValInPlace(ByRef AVect As Double(), ByVal X As Double)
        ' Multiplies each element of vector AVect by the constant X, and puts the result in AVect.
        '
        For i As Integer = 0 To AVect.GetUpperBound(0)
            AVect(i) *= X
        Next
    End Sub

    Public Shared Sub MatMultVal(ByRef A(,) As Double, ByRef B As Double, ByRef C(,) As Double)
        ' Multiplies the matix A by the constant B, and puts the result into C.
        '
        ReDim C(A.GetUpperBound(0), A.GetUpperBound(1))            'Set returned Mat dimension which is the same as A
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0) 'Multiply a matrix by val.
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    C(iRow, iCol) = (B * A(iRow, iCol))
                Next iCol
            Next iRow
        Catch e As Exception
            ReDim C(0, 0) : C(0, 0) = mfBadDataVal
            ReportError(e.Message, "MatMultVal")
        End Try
    End Sub

    Public Shared Sub MatMultValInPlace(ByRef A(,) As Double, ByVal B As Double)
        ' Multiplies the matix A by the constant B, and puts the result into A
        '
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0) 'Multiply a matrix by val.
                For iCol As Integer = 0 To A.GetUpperBound(1)
                    A(iRow, iCol) *= B
                Next iCol
            Next iRow
        Catch e As Exception
            ReportError(e.Message, "MatMultValInPlace")
        End Try
    End Sub

    Public Shared Sub MatMultVect(ByRef A(,) As Double, ByRef BVect As Double(), ByRef CVect As Double())
        ' Multiplies matrix A by vector B, and puts the result in vector C.
        '
        ReDim CVect(A.GetUpperBound(0))   'Reset dimensions of returned Vector
        Try
            Dim cIndex As Integer
            For i As Integer = 0 To CVect.Length - 1
                ' Pre-filled with the bad data value. On a dimension mismatch the caller gets one
                ' marker per row of A, plus a log entry.
                CVect(i) = mfBadDataVal 'Reset return vector
            Next

            ' The column count of A must equal the length of BVect. The result has one entry per
            ' row of A.
            If (A.GetUpperBound(1) = BVect.GetUpperBound(0)) Then
                For iRow As Integer = 0 To A.GetUpperBound(0)
                    Dim fSum As Double = 0.0
                    cIndex = 0
                    While cIndex < BVect.Length
                        fSum += (BVect(cIndex) * A(iRow, cIndex))
                        INC(cIndex, 1)
                    End While
                    CVect(iRow) = fSum
                Next
            Else
                ReportError("Incompatible matrix dimensions", "MatMultVect")
            End If
        Catch e As Exception
            ReDim CVect(0) : CVect(0) = mfBadDataVal
            ReportError(e.Message, "MatMultVect")
        End Try
    End Sub

    Public Shared Sub MatMultVectInPlace(ByRef A(,) As Double, ByRef BVect As Double())
        ' Multiplies matrix A by vector B, and puts the result in vector B
        '
        Dim cIndex As Integer
        ' The product is built in CVect and copied back only after every row is done, because each
        ' row needs all of the original BVect. On a mismatch or an exception, BVect is left
        ' unchanged.
        Dim CVect(BVect.Length - 1) As Double  'Init return vector

        Try
            For i As Integer = 0 To BVect.Length - 1
                CVect(i) = mfBadDataVal    'Reset return vector
            Next

            ' A's row count must equal BVect's length so the result fits back into BVect. A's
            ' columns are then read up to that same length.
            If (A.GetUpperBound(0) = BVect.GetUpperBound(0)) Then
                For iRow As Integer = 0 To A.GetUpperBound(0)
                    Dim fSum As Double = 0.0
                    cIndex = 0
                    While cIndex < BVect.Length
                        fSum += (BVect(cIndex) * A(iRow, cIndex))
                        INC(cIndex, 1)
                    End While
                    CVect(iRow) = fSum
                Next
            Else
                ReportError("Incompatible matrix dimensions", "MatMultVect")
                Exit Sub
            End If

            'copy the results back into BVect
            For i As Integer = 0 To BVect.Length - 1
                BVect(i) = CVect(i)               'Copy values
            Next
        Catch e As Exception
            ReportError(e.Message, "MatMultVectInPlace")
        End Try
    End Sub

    Public Shared Sub MatMultMat(ByRef A(,) As Double, ByRef B(,) As Double, ByRef C(,) As Double)
        ' Multiplies matrix A by matrix B, and puts the result in matrix C.
        '
        ReDim C(A.GetUpperBound(0), B.GetUpperBound(1)) 'Set dimension of returned matrix
        Try
            For iRow As Integer = 0 To A.GetUpperBound(0)
                For iCol As Integer = 0 To B.GetUpperBound(1)
                    C(iRow, iCol) = mfBadDataVal
                Next
            Next
            ' Inner dimensions must agree. Example: a 2x3 matrix times a 3x4 matrix gives a 2x4
            ' matrix, each entry a sum of 3 products. On a mismatch C keeps the bad data values
            ' written above.
            If (A.GetUpperBound(1) = B.GetUpperBound(0)) Then
                For iRow As Integer = 0 To A.GetUpperBound(0)
                    For iCol As Integer = 0 To B.GetUpperBound(1)
                        Dim fSum As Double = 0.0
                        For i As Integer = 0 To A.GetUpperBound(1)
                            fSum += (A(iRow, i) * B(i, iCol))
                        Next
                        C(iRow, iCol) = fSum
                    Next
                Next
            Else
                ReportError("Incompatible matrix dimensions", "MatMultMat)")
            End If

        Catch e As Exception
            ReDim C(0, 0) : C(0, 0) = mfBadDataVal
            ReportError(e.Message, "MatMultMat")
        End Try
    End Sub

    Public Shared Sub MatMultMatInPlace(ByRef A(,) As Double, ByRef B(,) As Double)
        ' Multiplies matrix A by matrix B, and puts the result in matrix A.
        '
        ' To avoid destroying the result as it is being computed, we introduce
        ' a temporary matrix, and copy it back into A at the end.
        Dim fSum As Double
        Dim iRow, iCol, limit As Integer
        ' The product goes into this temporary matrix because each entry reads a whole row of A,
        ' which writing results directly into A would overwrite. A changes only after all entries
        ' exist.
        Dim C(A.GetUpperBound(0), A.GetUpperBound(1)) As Double

        Try

            If A.GetUpperBound(1) = B.GetUpperBound(0) Then
                For iRow = 0 To A.GetUpperBound(0)
                    For iCol = 0 To B.GetUpperBound(1)
                        fSum = 0.0
                        For limit = 0 To A.GetUpperBound(1)
                            fSum += (A(iRow, limit) * B(limit, iCol))
                        Next
                        C(iRow, iCol) = fSum
                    Next
                Next
            Else
                ReportError("Incompatible matrix dimensions", "MatMultMat)")
                Exit Sub
            End If

            For iRow = 0 To A.GetUpperBound(0)
                For iCol = 0 To B.GetUpperBound(1)
                    A(iRow, iCol) = C(iRow, iCol)
                Next
            Next

        Catch e As Exception
            For iRow = 0 To A.GetUpperBound(0)
                For iCol = 0 To B.GetUpperBound(1)
                    C(iRow, iCol) = mfBadDataVal
                Next
            Next

            ReportError(e.Message, "MatMultMatInPlace")
        End Try
    End Sub


    Public Shared Sub MatDivVal(ByRef A(,) As Double, ByVal X As Double, ByRef C(,) As Double)
        ' Divides A by the constant X, and puts the result into C.
        Dim IRow As Integer
        ReDim C(A.GetUpperBound(0), A.GetUpperBound(1)) 'Set returned Mat dimension which is the same as A
        Try
            For IRow = 0 To A.GetUpperBound(0)
                Dim ICol As Integer
                For ICol = 0 To A.GetUpperBound(1)
                    ' Dividing by X = 0 gives Infinity or NaN per element and raises no Double
                    ' exception, so nothing is logged.
                    C(IRow, ICol) = A(IRow, ICol) / X
                Next
            Next
        Catch e As Exception
            ReDim C(0, 0) : C(0, 0) = mfBadDataVal
            ReportError(e.Message, "MatDivVal")
        End Try
    End Sub

    Public Shared Sub MatDivValInPlace(ByRef A(,) As Double, ByVal X As Double)
        ' Divides A by the constant X, and puts the result in A.
        Dim IRow As Integer
        Try
            For IRow = 0 To A.GetUpperBound(0)
                Dim ICol As Integer
                For ICol = 0 To A.GetUpperBound(1)
                    A(IRow, ICol) /= X
                Next
            Next
        Catch e As Exception
            ReportError(e.Message, "MatDivValInPlace")
        End Try
    End Sub

    Public Shared Sub MatTrans(ByRef A(,) As Double, ByRef C(,) As Double)
        ' Puts the transpose of A in C.
        Dim IRow As Integer
        'Sets the dimension to transposed orientation
        ReDim C(A.GetUpperBound(1), A.GetUpperBound(0))
        Try
            For IRow = 0 To A.GetUpperBound(0)
                Dim ICol As Integer
                For ICol = 0 To A.GetUpperBound(1)
                    C(ICol, IRow) = A(IRow, ICol)
                Next
            Next
        Catch e As Exception
            ReDim C(0, 0) : C(0, 0) = mfBadDataVal
            ReportError(e.Message, "MatTrans")
        End Try
    End Sub

    Public Shared Sub MatIdentity(ByRef A(,) As Double)
        ' Set A to the identity matrix.
        ' A must already be dimensioned.
        Dim IRow As Integer 'Sets A to identity matrix
        For IRow = 0 To A.GetUpperBound(0)
            Dim ICol As Integer
            For ICol = 0 To A.GetUpperBound(1)
                A(IRow, ICol) = If(IRow = ICol, 1.0, 0.0)
            Next
        Next
    End Sub

    Public Shared Sub MatZero(ByRef A(,) As Double)
        ' Set A to the zero matrix.
        ' A must already be dimensioned.
        'Sets A to zero
        Dim IRow As Integer
        For IRow = 0 To A.GetUpperBound(0)
            Dim ICol As Integer
            For ICol = 0 To A.GetUpperBound(1)
                A(IRow, ICol) = 0.0
            Next
        Next
    End Sub

    Public Shared Sub MatRandom(ByRef A(,) As Double, ByVal Xlow As Double, ByVal XHi As Double)
        ' Set the elements of A to random numbers between Xlow and XHi.
        ' A must already be dimensioned.
        Dim r As Random = New Random     'Sets Matrix to random values between Xlow and XHi
        Dim IRow As Integer
        For IRow = 0 To A.GetUpperBound(0)
            Dim ICol As Integer
            For ICol = 0 To A.GetUpperBound(1)
                A(IRow, ICol) = Xlow + (XHi - Xlow) * r.NextDouble()
            Next
        Next
    End Sub

    Public Shared Sub MatRandomNormal(ByRef A(,) As Double, ByVal Mean As Double, ByVal Sdev As Double)
        ' Each entry of A is set with a random value drawn from a normal distribution with the given Mean and Sdev
        '
        Dim iRow As Integer 'Sets A to random normal values
        For iRow = 0 To A.GetUpperBound(0)
            Dim iCol As Integer
            For iCol = 0 To A.GetUpperBound(1)
                A(iRow, iCol) = RandNorm(Mean, Sdev)
            Next
        Next
    End Sub

    Private Shared Function RandNorm(ByVal Mean As Double, ByVal Sdev As Double) As Double
        ' Returns a random number drawn from the normal distribution with the given
        ' Sdev and Mean, using the polar method.
        '

        Dim fac, r, v1, v2 As Double
        If RandNorm_flag Then
            RandNorm = Mean + Sdev * RandNorm_gset
            RandNorm_flag = False
        Else
            ' Rejection loop. Points are drawn in the square [-1, 1) x [-1, 1) until one falls
            ' inside the unit disk, which happens with probability pi/4, about 0.785 per try.
            Do
                v1 = 2.0F * Rnd(1) - 1.0
                v2 = 2.0F * Rnd(1) - 1.0
                r = v1 * v1 + v2 * v2
            Loop While r > 1
            ' fac = sqrt(-2 ln r / r) maps the disk point to standard normal values v1 * fac and
            ' v2 * fac; this branch returns v2 * fac and keeps v1 * fac for the next call.
            ' Example: r = 0.25 gives fac = sqrt(2.773 / 0.25), about 3.33. The result is then
            ' scaled by Sdev and shifted by Mean.
            fac = System.Math.Sqrt(-2 * System.Math.Log(r) / r)
            RandNorm_gset = v1 * fac : RandNorm_flag = True
            RandNorm = Mean + Sdev * (v2 * fac)
        End If

    End Function

    Public Shared Sub MatFill(ByRef A(,) As Double, ByVal X As Double)
        ' Set each element of A to the constant X.
        ' A must already be dimensioned.
        Dim IRow As Integer
        For IRow = 0 To A.GetUpperBound(0)
            Dim ICol As Integer
            For ICol = 0 To A.GetUpperBound(1)
                A(IRow, ICol) = X
            Next
        Next

    End Sub

    ' ///////////////////////////////////////////////////////////////
    ' OPERATORS
    ' ///////////////////////////////////////////////////////////////
    ' Multiplies a vector times the transpose of another vector,
    ' returning a matrix.
    ' Multiplies vector#1 times the transpose of vector#2.
    ' A = V1 * V2t
    ' The vectors can be column vectors or row vectors, but the 
    ' results will be the same in any case--we multiply element-
    ' wise, ignoring whether the vector is vertical or horizontal.
    ' The element from vector#1 (starting numbering the vector at 0) is the 
    ' row number of the matrix, and the element from vector#2 
    ' (starting numbering the vector at 0) is the column number.
    ' If the dimensions of the vectors are different, the result matrix
    ' is 1 x 1, with the single element -1.1E+30.
    Public Shared Sub OpMult_Vect_VectT(ByRef AVect As Double(), ByRef BVect As Double(), ByRef CMat As Double(,))

        Dim TCount As Integer ' Vector length
        Dim IRow, ICol As Integer ' Mat index
        TCount = AVect.Length - 1 ' Vector length
        ' Example: (1, 2) and (3, 4) give [[3, 4], [6, 8]]. The mismatch flag -1.1E+30 is fixed,
        ' not the bad data value, and nothing is logged.
        If (TCount = BVect.Length - 1) Then
            ReDim CMat(TCount, TCount)   ' Result Mat dimensions
            For IRow = 0 To TCount
                For ICol = 0 To TCount
                    CMat(IRow, ICol) = AVect(IRow) * BVect(ICol)
                Next
            Next
        Else
            ReDim CMat(0, 0)       ' Result Mat dimensions
            CMat(0, 0) = -1.1E+30  ' Data incompatibility flag
        End If
    End Sub

    ' Multiplies the transpose of a vector by another vector,
    ' returning a constant. It computes the dot product
    Public Shared Function OpMult_VectT_Vect(ByRef AVect As Double(), ByRef BVect As Double()) As Double
        ' Gives the dot product of vector#1 and vector#2.
        ' A.B = At*B  (the result is not a product of vectors but a constant)
        ' If the vectors are the same length, the result is
        ' n1*n1 + n2*n2 + ... + ni*ni + ...
        ' If the vectors are of different dimensions, then the answer is -1.1E+30.
        '
        Dim i As Integer       ' Counter
        Dim fDotprod As Double ' Result

        ' Find length of vector#1, compare it to length of vector#2.
        Dim nLenghtM1 As Integer = AVect.Length - 1
        ' Unlike VectTransMultVect, the lengths are compared first, and a mismatch returns
        ' -1.1E+30. Example: (1, 2) with (3, 4) gives 11.
        If (nLenghtM1 = BVect.Length - 1) Then ' Lengths equal?
            ' Yes.  Compute the dot product.
            fDotprod = 0.0
            For i = 0 To nLenghtM1             ' Sum for dot product
                fDotprod += AVect(i) * BVect(i)
            Next
        Else                                    ' No, lengths don't match
            fDotprod = -1.1E+30                 ' Data incompatibility flag
        End If
        Return fDotprod
    End Function

    Public Shared Function OpMult_VectT_Mat_SameVect(ByRef BVect As Double(), ByRef AMat As Double(,)) As Double
        ' Computes product of transpose of a vector times a matrix 
        ' times the same vector.  
        ' Result is a constant or scalar value.
        ' The result is:
        '     t t x*M*x = x*y where y = M*x
        '
        ' This has application, for example, in determining the 
        ' quadratic form associated with a matrix. 
        ' 
        ' Returns fQuadForm as the quadratic form of the vector and matrix.

        Dim CountM1 As Integer ' Vector length-1
        Dim CVect(), fQuadForm As Double ' Temporary vector, result
        Dim i As Integer   ' Counter

        CountM1 = BVect.Length - 1 ' Length-1
        If CountM1 = AMat.GetUpperBound(0) AndAlso CountM1 = AMat.GetUpperBound(1) Then
            ReDim CVect(CountM1)
            ' MatMultVect resizes CVect itself. Example: x = (1, 1) and M = [[2, 0], [0, 3]] give
            ' M*x = (2, 3) and x-t (M*x) = 5.
            MatMultVect(AMat, BVect, CVect)  ' M * x
            fQuadForm = 0.0                  ' Init result
            For i = 0 To CountM1
                fQuadForm += CVect(i) * BVect(i) ' x-t * [M*x]
            Next
        Else
            fQuadForm = -1.1E+30 ' Dimension problem, -1.1e30 flag
        End If
        Return fQuadForm
    End Function

    Public Shared Sub OpMult_Vect_VectT_Mat(ByRef AVect As Double(), ByRef BVect As Double(), ByRef AMat As Double(,), ByRef CMat As Double(,))
        ' Computes the product of a matrix by (vector times transpose of another vector)
        ' The result is a matrix:
        '  M*(v*wt)
        ' Returns CMat as the result of the sequence of operations above.
        '
        Dim TVect(1, 1) As Double           ' Temporary variable
        Dim VTLen As Integer           ' B-transpose length
        VTLen = AVect.Length - 1          ' B-transpose length
        ' AVect, BVect and both dimensions of AMat must all share one length n, giving an n x n
        ' result. Otherwise CMat is 1x1 holding -1.1E+30 and nothing is logged.
        If VTLen = BVect.GetUpperBound(0) AndAlso VTLen = AMat.GetUpperBound(0) AndAlso VTLen = AMat.GetUpperBound(1) Then
            ' The 2x2 initial size of TVect is only a placeholder; OpMult_Vect_VectT resizes it to
            ' n x n.
            OpMult_Vect_VectT(AVect, BVect, TVect)
            MatMultMat(AMat, TVect, CMat)
        Else
            ReDim CMat(0, 0)        ' Dimension problem
            CMat(0, 0) = -1.1E+30   ' Flag
        End If
    End Sub

    ' Same computation as OpMult_Vect_VectT_Mat()
    Public Shared Sub OpMult_Mat_Vect_VectT(ByRef AVect As Double(), ByRef BVect As Double(), ByRef AMat As Double(,), ByRef CMat As Double(,))

        OpMult_Vect_VectT_Mat(AVect, BVect, AMat, CMat)
    End Sub

    ' //////////////////
    ' LU/SVD/QR DECOMPOSITIONS
    ' //////////////////
    Private Shared Function Pythag(ByVal A As Double, ByVal B As Double) As Double
        ' Computes sqrt(A^2 + B^2) without destructive underflow or overflow
        Dim absa As Double
        Dim absb As Double
        'temp storage variables
        absa = System.Math.Abs(A)
        absb = System.Math.Abs(B)
        ' Dividing by the larger magnitude keeps the ratio at most 1, so squaring it cannot
        ' overflow even when A^2 or B^2 alone would. Example: (3, 4) gives 4 * sqrt(1 + 0.75^2) =
        ' 4 * 1.25 = 5.
        If absa > absb Then
            Pythag = absa * System.Math.Sqrt(1.0 + System.Math.Pow((absb / absa), 2))
        Else

            ' When both inputs are zero this returns 0 instead of computing 0 / 0.
            If absb = 0.0 Then

                Pythag = 0.0
            Else

                Pythag = absb * System.Math.Sqrt(1.0 + System.Math.Pow((absa / absb), 2))
            End If
        End If
    End Function

    Public Shared Sub LuDecomp(ByRef A(,) As Double, ByVal nNumRows As Integer, ByRef pivotIndex() As Integer, ByRef Factor As Double)
        ' Replaces matrix A with its LU decomposition, creating a permutation
        ' matrix.  Partial pivoting is used to favor numerical stability over speed.
        ' This routine comes from the Doolittle Method of decomposition.
        ' Factor returns +1 or -1 depending on the number of row interchanges.
        Dim i As Integer = 0 : Dim j As Integer : Dim k As Integer
        ' A must be at least nNumRows x nNumRows, and only its top-left block is used. pivotIndex
        ' needs nNumRows elements. A is overwritten with L below the diagonal and U on and above
        ' it; L's unit diagonal is not stored.
        Dim imax As Integer = 0
        Dim lcCheck As Double
        Dim lAIJ, lTemp, lBigTemp As Double
        ' Temporary storage
        Try
            ' RowScale(i) holds 1 / (largest magnitude in row i), so pivots are compared relative to
            ' their own row. Example: for rows (3, 100) and (2, 1), column 0 scales to 0.03 and 1,
            ' so row 1 becomes the pivot even though 3 > 2.
            Dim RowScale(nNumRows - 1) As Double   'Implicit scaling of each row
            ' Factor flips sign at each row interchange. Factor times the product of the resulting
            ' diagonal is the determinant of the original A.
            Factor = 1.0       'No row interchanges yet

            For i = 0 To nNumRows - 1
                lBigTemp = 0.0
                For j = 0 To nNumRows - 1
                    lTemp = System.Math.Abs(A(i, j))  'check on pivot element
                    If lTemp > lBigTemp Then lBigTemp = lTemp
                Next
                ' A row of zeros makes the matrix singular. This check runs before anything is
                ' written, so on this exit A and pivotIndex are untouched and only the error is
                ' logged.
                If lBigTemp = 0.0 Then
                    ReportError("Singular matrix", "LuDecomp")
                    Exit Sub
                End If
                RowScale(i) = 1.0 / lBigTemp
            Next
            ' Doolittle Method, column-wise
            For j = 0 To nNumRows - 1
                ' For column j, rows above the diagonal receive their U entries. Rows from j down
                ' receive entries not yet divided by the pivot, and those are the pivot
                ' candidates.
                For i = 0 To j - 1
                    lAIJ = A(i, j)
                    For k = 0 To i - 1
                        lAIJ -= A(i, k) * A(k, j)
                    Next
                    A(i, j) = lAIJ
                Next
                lBigTemp = 0.0
                For i = j To nNumRows - 1
                    lAIJ = A(i, j)
                    For k = 0 To j - 1
                        lAIJ -= A(i, k) * A(k, j)
                    Next
                    A(i, j) = lAIJ
                    lcCheck = RowScale(i) * System.Math.Abs(lAIJ)
                    ' Because the test is >= and lBigTemp starts at 0, imax is always set in this
                    ' loop, even for an all-zero column, so no row index from the previous column
                    ' is reused. On ties the later row wins.
                    If lcCheck >= lBigTemp Then	'Is it the best pivot so far?
                        lBigTemp = lcCheck
                        imax = i
                    End If
                Next
                If j <> imax Then 'Do we need to interchange rows?
                    For k = 0 To nNumRows - 1
                        lTemp = A(imax, k) : A(imax, k) = A(j, k) : A(j, k) = lTemp
                    Next
                    Factor = -Factor
                    ' Only imax needs the moved scale factor. Row j is not a pivot candidate
                    ' again, so its own entry is never read after this column.
                    RowScale(imax) = RowScale(j)
                End If
                ' pivotIndex(j) records the row exchanged with row j at step j, even when that row
                ' is j itself. A zero pivot becomes 1.0E-20 so the division below stays finite,
                ' and no error is logged in that case.
                pivotIndex(j) = imax : If A(j, j) = 0.0 Then A(j, j) = 1.0E-20
                If j <> nNumRows - 1 Then
                    lTemp = 1.0 / A(j, j)  'Multiplication faster than division  
                    For i = j + 1 To nNumRows - 1 'Divide all values below the pivot by A(j, j)
                        A(i, j) *= lTemp
                    Next
                End If
            Next
        Catch e As Exception
            ReportError(e.Message, "LuDecomp")
        End Try
    End Sub

    Public Shared Sub LuBackSubst(ByRef A(,) As Double, ByVal nNumRows As Integer, ByRef pivotIndex() As Integer, ByRef BVect() As Double)
        ' Solves a set of nNumRows linear equations using the back substitution
        ' algorithm.
        ' Each call to LuBackSubst() solves a new RHS, after the 
        ' decomposition done by LuDecomp().

        ' pivotIndex is index to permutation
        ' BVect is the right hand side of the system to be solved, but it is replaced
        ' by the solution when we are done.
        Dim i As Integer
        Dim j As Integer
        Dim nIndex As Integer
        Dim nStartCopy As Integer
        Dim nBs As Double
        ' Temporary storage variables
        Try

            ' Forward substitution
            ' We replace the BVect with the result as we go
            '
            For i = 0 To nNumRows - 1
                ' pivotIndex(i) names the row swapped with row i at step i of LuDecomp. Undoing
                ' the swaps in that same order as the pass moves down reproduces the
                ' decomposition's row order. A and pivotIndex must both come from LuDecomp with
                ' the same nNumRows.
                nIndex = pivotIndex(i)          ' nIndex is index to permutation
                nBs = BVect(nIndex)             ' New RHS. nBs is temporary storage
                BVect(nIndex) = BVect(i)        ' Copy original RHS

                ' nStartCopy is 1 + the index of the first nonzero right-hand value, and 0 (the
                ' Integer default) until one is seen. Leading zeros give zero forward terms, so
                ' the sums skip them. Example: b = (0, 0, 5, 1) sets nStartCopy = 3 at i = 2, and
                ' row 3 then sums only j = 2.
                If nStartCopy <> 0 Then
                    For j = nStartCopy - 1 To i - 1
                        nBs -= (A(i, j)) * (BVect(j))
                    Next
                Else
                    ' nStartCopy is index to first non-zero RHS element
                    If nBs <> 0.0 Then nStartCopy = i + 1
                End If

                BVect(i) = nBs

            Next i
            ' Back substitution
            ' We also use the BVect to return the back substitution result
            For i = (nNumRows - 1) To 0 Step -1
                ' Uses the upper triangle including the diagonal. A completed LuDecomp never
                ' leaves A(i, i) at exactly 0.
                nBs = BVect(i)  'temporary storage
                For j = i + 1 To (nNumRows - 1)
                    nBs -= (A(i, j)) * (BVect(j))
                Next
                BVect(i) = nBs / A(i, i)

            Next i
        Catch e As Exception
            ReportError(e.Message, "LuBackSubst")
        End Try
    End Sub

    Public Shared Sub MV_LUBackSubst(ByRef A(,) As Double, ByRef Index() As Integer, ByVal nNumRows As Integer, ByRef B() As Double)
        ' Solves a set of nNumRows linear equations using the back substitution
        ' algorithm.
        ' Each call to MV_LUBackSubst() solves a new RHS. After initial
        ' computations in MV_LUDecomp(), this solves for the inverse.
        ' A is the decomposed matrix.
        ' Index is the index to the permutation.
        ' B is the right hand side of the system to be solved, but
        ' is replaced by the solution when we are done.
        '
        Dim i, ii, ip, j As Integer : Dim sum_, s As Double
        ' ii = -1 means no nonzero right-hand value has been seen yet. Once set, sums start at
        ' that index. This is the same skip as nStartCopy in LuBackSubst, stored as the index
        ' itself rather than the index + 1.
        ii = -1
        For i = 0 To nNumRows - 1
            ip = Index(i)
            sum_ = B(ip)
            B(ip) = B(i)
            If ii > -1 Then
                For j = ii To i - 1
                    sum_ -= A(i, j) * B(j)
                Next
            ElseIf sum_ <> 0.0 Then
                ii = i   'First non-zero element of B
            End If
            B(i) = sum_
        Next
        ' Back substitution
        For i = nNumRows - 1 To 0 Step -1
            s = B(i)
            For j = i + 1 To nNumRows - 1
                s -= (A(i, j)) * (B(j))
            Next
            B(i) = s / A(i, i)
        Next
    End Sub

    Public Shared Sub MV_LUDecomp(ByRef A(,) As Double, ByRef Index() As Integer, ByVal nNumRows As Integer)
        ' Replaces matrix A with its LU decomposition, creating a permutation
        ' matrix.  Partial pivoting is used to favor numerical stability over speed.
        ' This routine comes from the Doolittle Method of decomposition.
        ' A is the square matrix to be converted to its LU form.  
        ' Index stores the permutations.
        ' nNumRows is the dimensions of the square matrix.

        Dim i, j, k As Integer
        Dim imax As Integer = 0
        Dim sum, dum, big As Double
        ' Temporary storage
        Dim vv(System.Math.Max(50, nNumRows - 1)) As Double
        ' vv has at least 51 elements and grows for nNumRows above 51. Each used entry holds 1 /
        ' (largest magnitude in that row), the same implicit scaling as in LuDecomp.
        For i = 0 To nNumRows - 1
            big = 0.0
            For j = 0 To nNumRows - 1
                Dim temp As Double = System.Math.Abs(A(i, j))
                If temp > big Then big = temp ' Pivot value
            Next

            ' On an all-zero row the routine leaves before A or Index is written, so callers can
            ' only notice through the error count.
            If big = 0.0 Then
                ReportError("Calculations error", "MV_LUDecomp")
                Exit Sub
            End If
            vv(i) = 1.0 / big
        Next

        For j = 0 To nNumRows - 1
            For i = 0 To j - 1
                sum = A(i, j)
                For k = 0 To i - 1
                    sum -= A(i, k) * A(k, j)
                Next
                A(i, j) = sum
            Next
            big = 0.0
            For i = j To nNumRows - 1
                sum = A(i, j)
                For k = 0 To j - 1
                    sum -= A(i, k) * A(k, j)
                Next
                A(i, j) = sum
                dum = vv(i) * System.Math.Abs(sum)
                If dum >= big Then ' Is the pivot
                    big = dum
                    imax = i
                End If
            Next

            If j <> imax Then 'interchange rows
                For k = 0 To nNumRows - 1
                    dum = A(imax, k)
                    A(imax, k) = A(j, k)
                    A(j, k) = dum
                Next
                vv(imax) = vv(j)
            End If

            ' Index(j) records the row exchanged with row j at step j. MV_LUBackSubst and
            ' MatDeterminant read it in that same order.
            Index(j) = imax

            ' A zero pivot becomes 1.0E-15 here, against 1.0E-20 in LuDecomp, so the two routines
            ' give different numbers on singular input.
            If A(j, j) = 0.0 Then A(j, j) = 1.0E-15
            If j <> nNumRows Then
                dum = 1.0 / A(j, j)
                For i = j + 1 To nNumRows - 1
                    A(i, j) *= dum
                Next
            End If
        Next
    End Sub

    Public Shared Function MV_LUDeterminant(ByRef A(,) As Double, ByVal nNumRows As Integer, ByVal rowSwapFlag As Integer) As Double
        ' rowSwapFlag is +/- 1, indicating the sign of the determinant.
        Dim determinant As Double
        ' rowSwapFlag must be the +1 or -1 parity of the row swaps, like the Factor returned by
        ' LuDecomp. Example: diagonal entries 2 and 3 with flag -1 give -6.
        determinant = rowSwapFlag

        For i As Integer = 0 To nNumRows - 1
            determinant *= A(i, i)
        Next
        Return determinant
    End Function

    Public Shared Sub MV_LUInverse(ByRef A(,) As Double, ByRef InvA(,) As Double, ByRef Index() As Integer, ByVal nNumRows As Integer)
        ' Does matrix inversion by using MV_LUBackSubst() nNumRows times.
        ' Pre-condition:
        ' A must be an already-computed LU decomposition of
        ' some matrix, Index is the permutation created in MV_LUDecomp().
        ' A is nNumRows by nNumRows.
        ' Note: A is not modified in this routine, and remains an LU decomp.
        ' Post-condition:
        ' InvA is the inverse of the original matrix which was decomposed in 
        ' its LU form.

        Dim BV(nNumRows - 1) As Double ' Local data
        ' InvA must already be at least nNumRows x nNumRows. It is written here but never resized.
        For i As Integer = 0 To nNumRows - 1 ' Solve for each column of inverse
            For j As Integer = 0 To nNumRows - 1
                BV(j) = 0.0 ' Init RHS to zeroes
            Next
            ' Column i of the inverse solves A x = e_i. Example: for the decomposition of [[2, 0],
            ' [0, 4]], the columns come out as (0.5, 0) and (0, 0.25).
            BV(i) = 1.0 ' All zeroes except ones in row i
            MV_LUBackSubst(A, Index, nNumRows, BV)

            For j As Integer = 0 To nNumRows - 1
                InvA(j, i) = BV(j) ' Put result in column i of InvA
            Next
        Next
    End Sub

    Public Shared Function MatDeterminant(ByRef A(,) As Double, ByVal nNumRows As Integer) As Double
        ' Computes the determinant of A from its LU decomposition. A is replaced by its LU form.
        Dim lusign(nNumRows) As Integer : Dim Determinant As Double
        ' MV_LUDecomp reports only through the log, so a rise in the error count is how a failure
        ' is detected. A is replaced by its LU form.
        Dim lastError As Integer = GetErrorCount()
        MV_LUDecomp(A, lusign, nNumRows)
        If lastError <> GetErrorCount() Then 'An error occured
            Determinant = mfBadDataVal   ' Error flag
            Return Determinant
        End If
        Determinant = 1.0
        For i As Integer = 0 To nNumRows - 1
            ' Index(i) <> i means row i was swapped at step i, and each swap negates the
            ' determinant. Example: [[0, 2], [3, 0]] swaps once and leaves the diagonal 3, 2, so
            ' the result is -6.
            If lusign(i) <> i Then Determinant = -Determinant 'Each row interchange changes the sign
            Determinant *= A(i, i)
        Next
        Return Determinant
    End Function


    Public Shared Sub MatInverse(ByRef A(,) As Double, ByVal nNumRows As Integer)
        ' Replaces A with its inverse, A must be invertable (non-singular).
        ' Uses LU matrix inversion
        Dim lusign(nNumRows - 1) As Integer
        Dim lastError As Integer = GetErrorCount()
        MV_LUDecomp(A, lusign, nNumRows)

        ' The only failure in MV_LUDecomp happens before A is written, so here A is still the
        ' original matrix. The extra entry logged with source MatInverse sits on top of the
        ' decomposition's own entry.
        If lastError <> GetErrorCount() Then 'An error occured
            ReportError("Error", "MatInverse")
            Exit Sub
        End If
        Dim ALu(,) As Double = Nothing : DuplicateMat(A, ALu) 'A takes the inverse, ALu keeps the LU factors
        MV_LUInverse(ALu, A, lusign, nNumRows)
    End Sub


    'This encapsulates all the LU related calls, including decomp, permutation and all
    Public Shared Sub SolveLU(ByRef A(,) As Double, ByRef BVect() As Double, ByVal nCount As Integer)
        'A is replaced by its LU decomposition and BVect by the solution.
		Dim pivotIndex(nCount - 1) As Integer : Dim FactorRow As Double = 1.0 'Storage for the permutation
		Dim errCount As Integer = GetErrorCount() 'Get the previous Err count before performing LU operatations

		'First, get LU version of a matrix and the permutations
		LuDecomp(A, nCount, pivotIndex, FactorRow)
		' LuDecomp logs instead of throwing, so a rise in the count is the only sign of a singular
		' matrix. BVect is then returned unchanged.
		If GetErrorCount() > errCount Then Exit Sub 'An error occured when finding the LU form of the matrix

		'Now, solve the system using the back substitution
		LuBackSubst(A, nCount, pivotIndex, BVect)

    End Sub

    Public Shared Sub LuImprove(ByRef A(,) As Double, ByRef ALud(,) As Double, ByRef pivotIndex() As Integer, ByRef BVect() As Double, ByRef Xvect() As Double, ByVal nCount As Integer)
        'Iterates once to improve the solution of A * X = BVect, given the LU decomposition ALud and the permutation vector pivotIndex.
        'The residual is solved for the error term, which is subtracted from Xvect.

        Dim TempRes(nCount - 1) As Double '   Temporary vector for results
        Dim lAx As Double
		Dim i, j As Integer 'Counter
		' The residual r = A*x - b needs the unfactored A. The correction e then solves A e = r
		' with the LU factors and is subtracted from x. Example: A = [[2]], b = (4) and x = (2.1)
		' give r = 0.2, e = 0.1 and a corrected x of 2.0. ALud and pivotIndex must come from
		' LuDecomp on the same A.
		For i = 0 To nCount - 1 'Calculate (A*X)i -bi, the ith component of the matrix-vector product minus the ith elemnt of b.
            lAx = -BVect(i)
            For j = 0 To nCount - 1
                lAx += A(i, j) * Xvect(j)
            Next
            TempRes(i) = lAx
        Next
		LuBackSubst(ALud, nCount, pivotIndex, TempRes) 'Solve for the error term
		For i = 0 To nCount - 1 'Substract the error from the solution
            Xvect(i) -= TempRes(i)
        Next
    End Sub

    'Solves A * X = B by LU decomposition followed by one step of iterative improvement.
    'The solution is returned in B.
    Public Shared Sub SolveLU_Ex(ByRef A(,) As Double, ByRef B() As Double, ByVal nCount As Integer)
        '
        Dim FactorRow As Double = 1.0
        Dim errCount As Integer = GetErrorCount() 'Get the previous Err count before performing LU operatations
        Dim Xvect(B.GetUpperBound(0)) As Double    'Copy of the right hand side
        Dim pivotIndex(nCount - 1) As Integer 'Storage for the permutation

        Dim ALud(0, 0) As Double : ALud(0, 0) = 0.0 'Init coef mat
        ' The copy must be taken before LuDecomp overwrites A in place. Afterwards ALud holds the
        ' original coefficients and A holds the factors, which is the order LuImprove takes for
        ' its first two arguments.
        DuplicateMat(A, ALud)   'Duplicate A into ALud

        ' Xvect keeps a copy of the right-hand side. LuImprove receives it as its BVect, and B is
        ' the vector it corrects.
        DuplicateVector(B, Xvect)     'Duplicate B into Xvect

		'First, get LU version of a matrix and the permutations
		LuDecomp(A, nCount, pivotIndex, FactorRow)
		If GetErrorCount() > errCount Then Exit Sub 'An error occured when finding the LU form of the matrix

        'Now, solve the system with the improvement step
        LuImprove(ALud, A, pivotIndex, Xvect, B, nCount)
    End Sub

    Public Shared Sub SvdDecomp(ByRef A(,) As Double, ByVal nNumRows As Integer, ByVal nNumCols As Integer, ByRef W As Double(), ByRef V As Double(,))
        'Performs a singular value decomposition of a given matrix A:
        'Householder reduction to bidiagonal form, accumulation of the
        'transformations and diagonalization by QR iterations.
        'On return A holds the left singular vectors, W the singular values
        'and V the right singular vectors.
        '
        Dim rv1(nNumRows - 1) As Double   'Temp storage
        ' SolveSvd and the regression routines pass nNumRows = nNumCols. W needs nNumRows elements
        ' and V needs at least nNumRows x nNumRows; neither is resized here. rv1 holds the
        ' superdiagonal of the bidiagonal form.
        Dim flag As Boolean
        Dim l As Integer = 0
        Dim nm As Integer = 0
        Dim its, i, j, jj, k As Integer
        Dim c, f, h, s, x, y, z As Double
        Dim g As Double = 0.0
        Dim scale As Double = 0.0
        ' anorm tracks the largest |W(i)| + |rv1(i)|. The convergence tests treat any value that
        ' leaves anorm unchanged when added to it as zero.
        Dim anorm As Double = 0.0

        'Householder reduction to bidiagonal form
        For i = 0 To nNumRows - 1
            l = i + 2
            rv1(i) = scale * g
            g = 0.0 : s = 0.0 : scale = 0.0
            If i < nNumCols Then
                ' The column is divided by the sum of its absolute values before squaring, so the
                ' sum of squares cannot overflow. It is multiplied back afterwards.
                For k = i To nNumCols - 1
                    scale += System.Math.Abs(A(k, i))
                Next
                If scale <> 0.0 Then
                    For k = i To nNumCols - 1
                        A(k, i) /= scale
                        s += System.Math.Pow(A(k, i), 2.0)
                    Next
                    f = A(i, i)
                    ' g takes the sign opposite to f, so f - g adds magnitudes and avoids
                    ' cancellation. Example: f = 3 and s = 25 give g = -5, h = 3 * (-5) - 25 =
                    ' -40, and A(i, i) = 8.
                    g = -Sign(System.Math.Sqrt(s), f)
                    h = f * g - s
                    A(i, i) = f - g
                    For j = l - 1 To nNumRows - 1
                        s = 0.0
                        For k = i To nNumCols - 1
                            s += A(k, i) * A(k, j)
                        Next
                        f = s / h
                        For k = i To nNumCols - 1
                            A(k, j) += f * A(k, i)
                        Next
                    Next
                    For k = i To nNumCols - 1
                        A(k, i) *= scale
                    Next
                End If
            End If
            W(i) = scale * g
            g = 0.0 : s = 0.0 : scale = 0.0
            If i + 1 <= nNumCols AndAlso i <> nNumRows Then
                ' Same scaled Householder step as above, applied along row i to produce the
                ' superdiagonal.
                For k = l - 1 To nNumRows - 1
                    scale += System.Math.Abs(A(i, k))
                Next
                If scale <> 0.0 Then
                    For k = l - 1 To nNumRows - 1
                        A(i, k) /= scale
                        s += A(i, k) * A(i, k)
                    Next
                    f = A(i, l - 1)
                    g = -Sign(System.Math.Sqrt(s), f)
                    h = f * g - s
                    A(i, l - 1) = f - g
                    For k = l - 1 To nNumRows - 1
                        rv1(k) = A(i, k) / h
                    Next
                    For j = l - 1 To nNumCols - 1
                        s = 0.0
                        For k = l - 1 To nNumRows - 1
                            s += A(j, k) * A(i, k)
                        Next
                        For k = l - 1 To nNumRows - 1
                            A(j, k) += s * rv1(k)
                        Next
                    Next
                    For k = l - 1 To nNumRows - 1
                        A(i, k) *= scale
                    Next
                End If
            End If
            anorm = Max(anorm, System.Math.Abs(W(i)) + System.Math.Abs(rv1(i)))
        Next

        'Accumulation of right-hand transformations
        For i = nNumRows - 1 To 0 Step -1
            ' Builds V from the row transformations stored in A, bottom row first. g and l carry
            ' values from the row handled in the previous pass, so this loop depends on its
            ' bottom-up order.
            If i < nNumRows - 1 Then
                If g <> 0.0 Then
                    For j = l To nNumRows - 1
                        V(j, i) = A(i, j) / A(i, l) / g
                    Next
                    For j = l To nNumRows - 1
                        s = 0.0
                        For k = l To nNumRows - 1
                            s += A(i, k) * V(k, j)
                        Next
                        For k = l To nNumRows - 1
                            V(k, j) += s * V(k, i)
                        Next
                    Next
                End If
                For j = l To nNumRows - 1
                    V(i, j) = 0.0
                    V(j, i) = 0.0
                Next
            End If
            V(i, i) = 1.0
            g = rv1(i)
            l = i
        Next

        'Accumulation of left-hand transformations
        For i = If(nNumCols < nNumRows, nNumCols, nNumRows) - 1 To 0 Step -1
            ' Builds U in A from the column transformations. A zero W(i) leaves column i zero
            ' except for the 1 added on the diagonal.
            l = i + 1
            g = W(i)
            For j = l To nNumRows - 1
                A(i, j) = 0.0
            Next
            If g <> 0.0 Then
                g = 1.0 / g
                For j = l To nNumRows - 1
                    s = 0.0
                    For k = l To nNumCols - 1
                        s += A(k, i) * A(k, j)
                    Next
                    f = s / A(i, i) * g
                    For k = i To nNumCols - 1
                        A(k, j) += f * A(k, i)
                    Next
                Next
                For j = i To nNumCols - 1
                    A(j, i) *= g
                Next
            Else
                For j = i To nNumCols - 1
                    A(j, i) = 0.0
                Next
            End If
            A(i, i) += 1.0
        Next

        'Diagonalization of the bidiagonal form
        For k = nNumRows - 1 To 0 Step -1
            ' At most 29 QR sweeps are spent on each singular value, from the last one upwards; a
            ' 30th pass logs the failure to converge.
            For its = 1 To 30
                flag = True
                For l = k To 0 Step -1 'Test for splitting
                    nm = l - 1
                    ' Splitting test. A term that does not change anorm when added to it is below
                    ' its rounding precision and counts as zero, so no separate tolerance is
                    ' needed.
                    If System.Math.Abs(rv1(l)) + anorm = anorm Then
                        flag = False
                        Exit For
                    End If
                    If System.Math.Abs(W(nm)) + anorm = anorm Then Exit For
                Next
                ' flag still True means W(nm) is negligible. The rotations below cancel the rv1
                ' entries, rotating columns nm and i of A.
                If flag Then
                    c = 0.0
                    s = 1.0
                    For i = l To k
                        f = s * rv1(i)
                        rv1(i) = c * rv1(i)
                        If System.Math.Abs(f) + anorm = anorm Then Exit For
                        g = W(i)
                        h = Pythag(f, g)
                        W(i) = h
                        h = 1.0 / h
                        c = g * h
                        s = -f * h
                        For j = 0 To nNumCols - 1
                            y = A(j, nm)
                            z = A(j, i)
                            A(j, nm) = y * c + z * s
                            A(j, i) = z * c - y * s
                        Next
                    Next
                End If
                z = W(k)
                ' l = k means the superdiagonal entry next to W(k) is negligible, so W(k) has
                ' converged.
                If l = k Then 'Convergence
                    ' Negating both the singular value and column k of V keeps U * diag(W) * V-t
                    ' unchanged.
                    If z < 0.0 Then 'Singular value is made nonnegative
                        W(k) = -z
                        For j = 0 To nNumRows - 1
                            V(j, k) = -V(j, k)
                        Next
                    End If
                    Exit For
                End If
                If its = 30 Then
                    ReportError("Failed to converge in " & its & " IterCount", "SvdDecomp")
                    Exit Sub
                End If
                x = W(l) 'Shift from bottom 2-by-2 minor
                nm = k - 1
                y = W(nm)
                g = rv1(nm)
                h = rv1(k)
                ' f is the shifted start value for the sweep. Sign(g, f) gives the root with the
                ' same sign as f, so f + Sign(g, f) does not cancel.
                f = ((y - z) * (y + z) + (g - h) * (g + h)) / (2.0 * h * y)
                g = Pythag(f, 1.0)
                f = ((x - z) * (x + z) + h * (y / (f + Sign(g, f)) - h)) / x
                c = 1.0
                s = 1.0
                ' Each j applies one rotation to columns j and i of V and one to columns j and i
                ' of A, moving the off-bidiagonal entry down towards W(k).
                For j = l To nm 'Next QR transformation
                    i = j + 1
                    g = rv1(i)
                    y = W(i)
                    h = s * g
                    g = c * g
                    z = Pythag(f, h)
                    rv1(j) = z
                    c = f / z
                    s = h / z
                    f = x * c + g * s
                    g = g * c - x * s
                    h = y * s
                    y *= c
                    For jj = 0 To nNumRows - 1
                        x = V(jj, j)
                        z = V(jj, i)
                        V(jj, j) = x * c + z * s
                        V(jj, i) = z * c - x * s
                    Next
                    z = Pythag(f, h)
                    W(j) = z
                    ' When z is 0 the rotation angle is arbitrary, and the c and s from the
                    ' previous rotation are kept.
                    If z <> 0.0 Then
                        z = 1.0 / z
                        c = f * z
                        s = h * z
                    End If
                    f = c * g + s * y
                    x = c * y - s * g
                    For jj = 0 To nNumCols - 1
                        y = A(jj, j)
                        z = A(jj, i)
                        A(jj, j) = y * c + z * s
                        A(jj, i) = z * c - y * s
                    Next
                Next
                rv1(l) = 0.0
                rv1(k) = f
                W(k) = x
            Next its
        Next k
    End Sub


    Public Shared Sub SvdBackSubst(ByRef U(,) As Double, ByRef W As Double(), ByRef V(,) As Double, ByRef BVect As Double(), ByRef Xvect As Double(), ByVal nNumRows As Integer, ByVal nNumCols As Integer)
        ' Solves A * X = B for vector X, given the decomposition of matrix A into U*W*V^T matrices.
        ' Singular values of the W vector which are equal to 0 are skipped, 
        ' resulting in the minimum-length least squares solution.
        '
        ' Uses information computed by SvdDecomp.
        ' Xvect is redimensioned to nNumRows elements.

        ' The solution is x_j = V_j * (U_j * B) / w_j, and if the singular value
        ' is 0, the corresponding term is set to 0.

        Dim counter_i, counter_j, counter_k As Integer
        Dim x As Double

        ' Xvect1 holds diag(1/W) * U-t * b. Only W exactly equal to 0 is skipped, so a tiny
        ' nonzero singular value is still divided by. Example: W = (2, 0) and U-t b = (4, 3) give
        ' (2, 0).
        Dim Xvect1(nNumRows - 1) As Double
        ' ReDim discards the caller's Xvect contents and gives it nNumRows elements.
        ReDim Xvect(nNumRows - 1)
        For counter_i = 0 To nNumRows - 1
            x = 0.0
            If W(counter_i) <> 0.0 Then 'if  W(j) = 0 then X(j) = 0
                For counter_k = 0 To nNumCols - 1 'Sum the products U(k,i) * BVect(k)
                    x += U(counter_k, counter_i) * BVect(counter_k)
                Next counter_k
                'Divide by W(i).  We know that W(i) is not 0.
                x /= W(counter_i)
            End If
            Xvect1(counter_i) = x
		Next counter_i

        'Now multiply by V to get the solution
        For counter_i = 0 To nNumRows - 1
            x = 0.0            ' To initialize return value
            For counter_j = 0 To nNumRows - 1
                x += V(counter_i, counter_j) * Xvect1(counter_j)
            Next counter_j
			Xvect(counter_i) = x
		Next counter_i

	End Sub

    Public Shared Sub SolveSvd(ByRef A(,) As Double, ByRef BVect() As Double, ByRef Xvect() As Double, ByVal nCount As Integer)
        'Decomposes A by SVD, then solves A * Xvect = BVect.
		Dim WVect(nCount - 1) As Double  ' Svd results vector
		Dim VMat(nCount - 1, nCount - 1) As Double    ' Svd results matrix
		Dim ErrCount As Integer = GetErrorCount() ' Error count at start

		'First, do SVD decomposition of A matrix.
		SvdDecomp(A, nCount, nCount, WVect, VMat)
		' SvdDecomp has already overwritten A with U. After a logged failure, Xvect is left as the
		' caller passed it.
		If GetErrorCount() > ErrCount Then Exit Sub	 ' An error occurred during SVD

		'Now, do the backsubstitution using the decomposition.
		SvdBackSubst(A, WVect, VMat, BVect, Xvect, nCount, nCount)

    End Sub

    Public Shared Sub QrDecomp(ByRef A(,) As Double, ByRef CVect() As Double, ByRef Dvect() As Double, ByVal nNumRows As Integer, ByRef bIsSingular As Boolean)
        'Computes the QR decomposition of the square matrix A.
        'The upper triangular matrix R is returned in the upper triangle of A,
        'except for the diagonal elements which are returned in Dvect.
        'bIsSingular is set when a singularity is encountered.
        '
        bIsSingular = False 'reset, meaning not singular
        '
        Dim counter_i, counter_j, counter_k As Integer

        Dim nScale, nShift, nSum As Double

        ' Householder QR over columns 0 to n - 2. Q is kept implicitly as the vectors left in A on
        ' and below the diagonal, one per column, with CVect(i) as their normalising constants.
        For counter_i = 0 To nNumRows - 2
            ' Dividing the column by its largest magnitude keeps the sum of squares from
            ' overflowing.
            nScale = 0.0
            For counter_k = counter_i To nNumRows - 1
                nScale = Max(nScale, System.Math.Abs(A(counter_k, counter_i)))
            Next counter_k
            ' A zero column is flagged as singular, but the loop continues, so every CVect and
            ' Dvect entry still gets a value.
            If nScale = 0.0 Then	'Singular case 
                bIsSingular = True
                CVect(counter_i) = 0.0 : Dvect(counter_i) = 0.0
            Else
                For counter_k = counter_i To nNumRows - 1
                    A(counter_k, counter_i) /= nScale
                Next counter_k
                nSum = 0.0
                For counter_k = counter_i To nNumRows - 1
                    nSum += System.Math.Pow(A(counter_k, counter_i), 2)
                Next counter_k
                ' Worked example for the column (3, 4): nScale = 4, the scaled column is (0.75,
                ' 1), nSum = 1.5625 and the shift is 1.25. A(i, i) becomes 2, CVect(i) = 2.5, and
                ' Dvect(i) = -5 is the R diagonal, whose magnitude is the column norm 5.
                nShift = Sign(System.Math.Sqrt(nSum), A(counter_i, counter_i))
                A(counter_i, counter_i) += nShift
                CVect(counter_i) = nShift * A(counter_i, counter_i)
                Dvect(counter_i) = -nScale * nShift

                For counter_j = counter_i + 1 To nNumRows - 1
                    nSum = 0.0
                    For counter_k = counter_i To nNumRows - 1
                        nSum += (A(counter_k, counter_i)) * (A(counter_k, counter_j))
                    Next counter_k
                    ' Applies the reflection I - u * u-t / CVect(i) to each later column.
                    Dim nTau As Double = nSum / CVect(counter_i)
                    For counter_k = counter_i To nNumRows - 1
                        A(counter_k, counter_j) -= nTau * (A(counter_k, counter_i))
                    Next counter_k
                Next counter_j
            End If
        Next counter_i

        ' The last diagonal needs no reflection, and a zero there is the only singularity test for
        ' the last column.
        Dvect(nNumRows - 1) = A(nNumRows - 1, nNumRows - 1)
        If Dvect(nNumRows - 1) = 0.0 Then bIsSingular = True

    End Sub

    Public Shared Sub QrSolve(ByRef A(,) As Double, ByRef CVect() As Double, ByRef Dvect() As Double, ByRef BVect() As Double, ByVal nNumRows As Integer)
        ' Solves A * X = B using the QR decomposition computed by QrDecomp().
        ' The solution replaces BVect.
        Dim counter_i, counter_j As Integer : Dim x As Double
        Dim Sum As Double
        ' Applies the stored reflections to BVect in the order they were built, which forms Q-t *
        ' b. RSolve then back-substitutes with R.
        For counter_i = 0 To nNumRows - 2
            Sum = 0.0
            For counter_j = counter_i To nNumRows - 1
                Sum += (A(counter_j, counter_i)) * BVect(counter_j)
            Next counter_j
            x = Sum / CVect(counter_i)
            For counter_j = counter_i To nNumRows - 1
                BVect(counter_j) -= x * (A(counter_j, counter_i))
            Next counter_j
        Next counter_i
        RSolve(A, Dvect, BVect, nNumRows)

	End Sub

	Public Shared Sub RSolve(ByRef A(,) As Double, ByRef d() As Double, ByRef B() As Double, ByVal nNumRows As Integer)
        'Solves R * X = B by back substitution, R being held in A and d
        '
        Dim counter_i, counter_j As Integer
        ' The diagonal comes from d and the rest of R from the upper triangle of A. A zero d gives
        ' Infinity or NaN rather than an exception. Example: R = [[2, 1], [0, 4]] and b = (5, 8)
        ' give x(1) = 2 and x(0) = (5 - 2) / 2 = 1.5.
        B(nNumRows - 1) /= d(nNumRows - 1)
        For counter_i = nNumRows - 2 To 0 Step -1
            Dim nSum As Double = 0.0
            For counter_j = counter_i + 1 To nNumRows - 1
                nSum += A(counter_i, counter_j) * B(counter_j)
            Next counter_j
            B(counter_i) = (B(counter_i) - nSum) / d(counter_i)
        Next counter_i
    End Sub

    Public Shared Sub Rotate(ByRef R(,) As Double, ByRef qt(,) As Double, ByVal i As Integer, ByVal A As Double, ByVal B As Double, ByVal nNumRows As Integer)
        'Applies a Jacobi rotation to rows i and i+1 of R and qt
		Dim counter_j As Integer : Dim c, f, y, w As Double
        ' c = a / sqrt(a^2 + b^2) and s = b / sqrt(a^2 + b^2), so c^2 + s^2 = 1. Example: a = 3, b
        ' = 4 takes the last branch with y = 0.75, s = 0.8 and c = 0.6.
        If A = 0.0 Then
            ' For a = 0 the rotation is a quarter turn, and s takes the sign of b.
            c = 0.0 : f = If(B >= 0.0, 1.0, -1.0)
        ElseIf Math.Abs(A) > Math.Abs(B) Then
            y = B / A
            c = Sign(1.0 / System.Math.Sqrt(1.0 + System.Math.Pow(y, 2)), A)
            f = y * c
        Else 'To avoid the overflow
            y = A / B
            f = Sign(1.0 / System.Math.Sqrt(1.0 + System.Math.Pow(y, 2.0)), B)
            c = y * f
        End If

        ' R is updated only from column i onwards, so both rows are expected to be zero left of
        ' column i. qt is rotated across all its columns.
        For counter_j = i To nNumRows - 1
            w = R(i, counter_j) : y = R(i + 1, counter_j)
            R(i, counter_j) = c * w - f * y
            R(i + 1, counter_j) = f * w + c * y
        Next counter_j

        For counter_j = 0 To nNumRows - 1
            w = qt(i, counter_j) : y = qt(i + 1, counter_j)
            qt(i, counter_j) = c * w - f * y
            qt(i + 1, counter_j) = f * w + c * y
        Next counter_j
    End Sub

    Public Shared Sub QrUpdate(ByRef R(,) As Double, ByRef qt(,) As Double, ByRef U() As Double, ByRef V() As Double)
        ' Update a QR decomposition without having to redo everything

        ' Given an nNumRows by nNumRows matrix R and two vectors U[] and V[]
        ' of length nNumRows, this function returns a version of R updated
        ' for the matrix R + (U * Transpose(V)).
        ' Also, the matrix qt gets updated.
        Dim counter_i, counter_k As Integer : Dim nFirstNotUsed As Integer
        'Here we guess the dimension of A as the same size as U
        '
        nFirstNotUsed = U.Length

        'Find the last non-zero element of U
        For counter_i = nFirstNotUsed - 1 To 0 Step -1
            If U(counter_i) <> 0.0 Then Exit For
        Next counter_i
        ' The matrix size is taken from U's length. If U is all zero, the scan ends with counter_i
        ' = -1. Clamping to 0 skips both rotation loops, and row 0 then gains U(0) * V = 0, so R
        ' is unchanged.
        If counter_i < 0 Then counter_i = 0

        'Transform R + U * Transpose(V) to upper Hessenberg form
        For counter_k = counter_i - 1 To 0 Step -1
            ' Each rotation on rows k and k + 1 uses (U(k), -U(k + 1)), folding U(k + 1) into
            ' U(k). U(k) then becomes sqrt(U(k)^2 + U(k + 1)^2), computed from the larger
            ' magnitude to avoid overflow. Example: 3 and 4 give 5. U is modified in place.
            Rotate(R, qt, counter_k, U(counter_k), -U(counter_k + 1), nFirstNotUsed)
            If U(counter_k) = 0.0 Then
                U(counter_k) = System.Math.Abs(U(counter_k + 1))
            ElseIf System.Math.Abs(U(counter_k)) > System.Math.Abs(U(counter_k + 1)) Then
                U(counter_k) = System.Math.Abs(U(counter_k)) * System.Math.Sqrt(1.0 + Square(U(counter_k + 1) / U(counter_k)))
            Else
                U(counter_k) = System.Math.Abs(U(counter_k + 1)) * System.Math.Sqrt(1.0 + Square(U(counter_k) / U(counter_k + 1)))
            End If
        Next counter_k

        'Add the V vector to the first line of R
        For counter_k = 0 To nFirstNotUsed - 1
            ' After the rotations only U(0) can be nonzero, so U * V-t changes row 0 alone.
            R(0, counter_k) += U(0) * V(counter_k)
        Next counter_k
        'Transform the upper Hessenberg matrix back to upper triangular form
        For counter_k = 0 To counter_i - 1
            ' Rotating on (R(k, k), -R(k + 1, k)) clears the subdiagonal left by the first pass
            ' and restores upper triangular form.
            Rotate(R, qt, counter_k, R(counter_k, counter_k), -R(counter_k + 1, counter_k), nFirstNotUsed)
        Next counter_k

    End Sub

    Public Shared Sub SolveQr(ByRef A(,) As Double, ByRef B() As Double, ByVal nCount As Integer)
        ' Just a wrapper for QrDecomp() and then QrSolve().
        Dim CVect(nCount) As Double
        Dim Dv(nCount) As Double
        Dim lastError As Integer = GetErrorCount() : Dim bIsSingular As Boolean = False
        QrDecomp(A, CVect, Dv, nCount, bIsSingular) 'Executes QR decomposition of the matrix

        ' On a singular system this returns without solving, so B keeps its values, while A has
        ' already been overwritten by QrDecomp.
        If GetErrorCount() > lastError OrElse bIsSingular <> False Then Exit Sub 'Error was incured while calculating or sys singular
        QrSolve(A, CVect, Dv, B, nCount)
    End Sub

    Public Shared Sub GaussJordan(ByRef A(,) As Double, ByRef B(,) As Double, ByVal nNumRows As Integer, ByVal nNumCols As Integer)
        'Gauss-Jordan elimination with full pivoting.
        'On return A is replaced by its inverse and B by the solution vectors.
        '
        Dim resIndxCol As Integer = 0
        Dim resIndxRow As Integer = 0
        Try
            Dim counter_i, counter_j, counter_k, counter_l As Integer
            Dim pivot, dum, Temp As Double
            Dim ColIndx(nNumRows) As Integer, RowIndx(nNumRows) As Integer, ipiv(nNumRows) As Integer

            ' ipiv(k) becomes 1 once column k has been a pivot column. RowIndx and ColIndx record
            ' each step's pivot position for the final unscramble. A must be nNumRows square and B
            ' nNumRows x nNumCols.
            For counter_j = 0 To nNumRows - 1
                ipiv(counter_j) = 0 'Init values
            Next counter_j

            For counter_i = 0 To nNumRows - 1	'Main loop over the columns to be reduced
                pivot = 0.0
                ' Full pivoting takes the largest magnitude among unused rows and columns. With >=
                ' and pivot starting at 0, a candidate is recorded whenever an unused column
                ' remains, so the previous step's indices are not reused.
                For counter_j = 0 To nNumRows - 1	'Loop to search for a pivot
                    If ipiv(counter_j) <> 1 Then	'Skip if indice already chosen
                        For counter_k = 0 To nNumRows - 1
                            If ipiv(counter_k) = 0 Then
                                If System.Math.Abs(A(counter_j, counter_k)) >= pivot Then	'get the max
                                    pivot = System.Math.Abs(A(counter_j, counter_k))
                                    resIndxRow = counter_j : resIndxCol = counter_k
                                End If
                            End If
                        Next counter_k
                    End If
                Next counter_j

                ipiv(resIndxCol) += 1

                ' Swapping rows of A and B moves the pivot onto the diagonal at (resIndxCol,
                ' resIndxCol). The matching column swap in A is deferred to the end.
                If resIndxRow <> resIndxCol Then	' Do we have to interchange the row?
                    For counter_l = 0 To nNumRows - 1
                        Swap(A(resIndxRow, counter_l), A(resIndxCol, counter_l))
                    Next counter_l
                    For counter_l = 0 To nNumCols - 1
                        Swap(B(resIndxRow, counter_l), B(resIndxCol, counter_l))
                    Next counter_l
                End If

                RowIndx(counter_i) = resIndxRow
                ColIndx(counter_i) = resIndxCol 'Pivot to take when going back
                ' A zero pivot means every remaining candidate is zero. The routine stops with A
                ' and B partly reduced.
                If A(resIndxCol, resIndxCol) = 0.0 Then
                    ReportError("Singular Matrix", "GaussJordan")
                    Exit Sub
                End If

                'Divide the pivot row by the pivot element
                dum = 1.0 / A(resIndxCol, resIndxCol)
                ' Setting the pivot to 1 before scaling the row leaves 1 / pivot in that place,
                ' which is the inverse's entry. This lets the inverse build up in A's own storage.
                A(resIndxCol, resIndxCol) = 1.0
                For counter_l = 0 To nNumRows - 1
                    A(resIndxCol, counter_l) *= dum
                Next counter_l

                For counter_l = 0 To nNumCols - 1
                    B(resIndxCol, counter_l) *= dum
                Next counter_l

                'Reduce the rows, except the pivot row
                For counter_k = 0 To nNumRows - 1
                    If counter_k <> resIndxCol Then
                        Temp = A(counter_k, resIndxCol)
                        ' Likewise, zeroing the pivot-column entry before the update leaves -Temp
                        ' / pivot there, the inverse's entry for that row.
                        A(counter_k, resIndxCol) = 0.0
                        For counter_l = 0 To nNumRows - 1
                            A(counter_k, counter_l) -= (A(resIndxCol, counter_l)) * Temp
                        Next counter_l
                        For counter_l = 0 To nNumCols - 1
                            B(counter_k, counter_l) -= (B(resIndxCol, counter_l)) * Temp
                        Next counter_l
                    End If
                Next
            Next counter_i
            '
            For counter_l = nNumRows - 1 To 0 Step -1	' Final step: Unscramble the inverse matrix by interchanging columns
                ' Column swaps are undone in reverse order of the row swaps made during
                ' elimination. B needs no unscrambling.
                If ColIndx(counter_l) <> RowIndx(counter_l) Then
                    For counter_k = 0 To nNumRows - 1
                        Swap(A(counter_k, RowIndx(counter_l)), A(counter_k, ColIndx(counter_l)))
                    Next counter_k
                End If
            Next counter_l
 
        Catch e As Exception
            ReportError(e.Message, "GaussJordan")
        End Try
    End Sub


    Public Shared Sub SolveMultiRegLu(ByRef X(,) As Double, ByRef Y() As Double, ByVal nNumIndependentVars As Integer, ByRef B() As Double)
        ' Solves a multiple linear regression for a vector B, 
        ' given a matrix X of independent variables and a vector Y of 
        ' dependent variables.
        '
        ' X are the independent variables. X_i[] is the ith independent variable.
        ' Y are the dependent variables.
        ' B is the solution vector
        '
        ' Y_j = B_0*1.0 + B_1*X1_j + B_2*X2_j + ... + B_i*X_i_j for (j = 0 to N-1)
        '
        ' B, X and Y are related by the linear least squares equation:
        '
        '   Y = XB
        '
        ' The equation can be solved by multiplying both sides by
        '   X-t
        '   X-t Y = X-t X B
        ' and then inverting
        '   (X-t X)^-1 (X-t Y) = B
        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        ' The 2x2 initial values here are placeholders only. MatTrans and MatMultMat ReDim their
        ' outputs before writing.
        Dim LHSmat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        ' No column of 1.0 is added here, so X must already contain it for B_0. X needs
        ' nNumIndependentVars + 1 columns, because LuDecomp reads that many rows and columns of
        ' X-t X. Y needs one entry per row of X.
        Dim MatLen As Integer = nNumIndependentVars + 1
        Dim pivotIndex(MatLen - 1) As Integer
        ReDim B(MatLen - 1)
        Dim FactorRow As Double = 1.0
        Dim errCount As Integer = GetErrorCount()

        ' First, prepare LHS matrix.  Compute X-t as TransMat, and then
        ' X-t X as LHSmat
        '
        MatTrans(X, TransMat)                  ' X-t = TransMat
        ' Each step checks the error count, so a failure stops the chain before a later step reads
        ' bad data values.
        If GetErrorCount() > errCount Then Exit Sub
        MatMultMat(TransMat, X, LHSmat)       ' X-t X = LHSmat
        If GetErrorCount() > errCount Then Exit Sub

        ' Now, prepare RHS vector.  Compute 
        ' X-t Y = B
        MatMultVect(TransMat, Y, B)
        If GetErrorCount() > errCount Then Exit Sub

        ' Now, solve LHSmat b = RHSvect using LU  
        LuDecomp(LHSmat, MatLen, pivotIndex, FactorRow)
        ' On success B holds the coefficients in X's column order. When column 0 of X is all ones,
        ' B(0) is the constant term.
        If GetErrorCount() > errCount Then Exit Sub
        LuBackSubst(LHSmat, MatLen, pivotIndex, B)       ' Result returned in B
    End Sub

    Public Shared Sub SolveMultiRegLu_Ex(ByRef X(,) As Double, ByRef Y() As Double, ByVal nNumIndependentVars As Integer, ByRef B() As Double)
        ' Solves a multiple linear regression for a vector B, 
        ' given a matrix X of independent variables and a vector Y of 
        ' dependent variables.
        ' This is a modified version of SolveMultiRegLu() which adds
        ' one step of iterative improvement.
        '
        ' B, X and Y are related by the linear least squares equation:
        '
        '   Y = XB
        '
        ' The equation can be solved by multiplying both sides by
        '   X-t
        '   X-t Y = X-t X B
        ' and then inverting
        '   (X-t X)^-1 (X-t Y) = B
        Dim LHSorig(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim LHSmat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim RHSvect() As Double
        Dim MatLen As Integer = nNumIndependentVars + 1
        ReDim RHSvect(1)
        ReDim LHSmat(1, 1)
        ReDim LHSorig(1, 1)
        Dim pivotIndex(MatLen) As Integer
        RHSvect(0) = 0.0
        Dim FactorRow As Double = 1.0
        Dim errCount As Integer = GetErrorCount()

        ' First, prepare LHS matrix.  Compute X-t as TransMat, and then
        ' X-t X as LHSmat
        '
        MatTrans(X, TransMat)                 ' X-t = TransMat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultMat(TransMat, X, LHSmat)      ' X-t X = LHSmat
        ' LHSorig must be copied before LuDecomp overwrites LHSmat, because LuImprove needs the
        ' unfactored matrix for its residual.
        DuplicateMat(LHSmat, LHSorig) 'Duplicate LHSmat into LHSorig
        If GetErrorCount() > errCount Then Exit Sub

        ' Now, prepare RHS vector.  Compute 
        ' X-t Y = B
        MatMultVect(TransMat, Y, B)
        ' RHSvect keeps X-t Y. LuImprove receives it as the right-hand side, and B is the vector
        ' it corrects.
        DuplicateVector(B, RHSvect) 'Duplicate B into RHSvect
        If GetErrorCount() > errCount Then Exit Sub

        ' Now, solve LHSmat b = RHSvect using LU  
        LuDecomp(LHSmat, MatLen, pivotIndex, FactorRow)
        If GetErrorCount() > errCount Then Exit Sub
        LuImprove(LHSorig, LHSmat, pivotIndex, RHSvect, B, MatLen)
    End Sub

    Public Shared Sub SolvePolyRegLu(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, ByRef B() As Double)
        ' Solves a polynomial regression for a vector B,
        ' given a one-dimensional vector of independent values X and a vector of 
        ' dependent values Y.  B holds all the polynomial coefficients, and
        ' nOrder holds the order of the polynomial.
        '
        ' Y_j = B_0 + B_1*x_j + B_2*x_j^2 + ... + B_i*x_j^i for i = 0 to nOrder.
        '
        ' The equation can be solved by multiplying both sides by:
        '   X-t
        '   X-t Y = X-t X B
        ' and then inverting for
        '   (X-t X)^-1 (X-t Y) = B
        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim DesignMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim LHSmat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim Matlen As Integer = nOrder + 1
        Dim pivotIndex() As Integer
        Dim FactorRow As Double
        Dim iRow, iPower As Integer
        Dim errCount As Integer = GetErrorCount()
        FactorRow = 1.0
        ' Row j of the design matrix is (1, x_j, x_j^2, ..., x_j^nOrder). Example: nOrder = 2 and
        ' x = 3 give (1, 3, 9). Fewer distinct x values than nOrder + 1 make X-t X singular.
        ReDim DesignMat(X.GetUpperBound(0), Matlen - 1)
        ReDim pivotIndex(Matlen - 1)

        'Build the matrix of the powers of X
        For iRow = 0 To X.Length - 1
            For iPower = 0 To Matlen - 1
                If iPower = 0 Then
                    DesignMat(iRow, iPower) = 1.0
                ElseIf iPower = 1 Then
                    DesignMat(iRow, iPower) = X(iRow)
                Else
                    ' Math.Pow with a whole-number exponent keeps the sign of a negative base, so
                    ' (-2)^3 = -8.
                    DesignMat(iRow, iPower) = System.Math.Pow(X(iRow), iPower)
                End If
            Next
        Next
        MatTrans(DesignMat, TransMat)       ' X-t = TransMat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultMat(TransMat, DesignMat, LHSmat) ' X-t X = LHSmat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultVect(TransMat, Y, B)      ' X-t Y = B
        If GetErrorCount() > errCount Then Exit Sub

        ' Now, solve LHSmat b = RHSvect using LU.
        LuDecomp(LHSmat, Matlen, pivotIndex, FactorRow)
        If GetErrorCount() > errCount Then Exit Sub
        LuBackSubst(LHSmat, Matlen, pivotIndex, B)

    End Sub

    Public Shared Sub SolvePolyRegLu_Ex(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, ByRef B() As Double)
		' Solves a polynomial regression for a vector B,
		' given a one-dimensional vector of independent values X and a vector of 
		' dependent values Y.  B holds all the polynomial coefficients, and
        ' nOrder holds the order of the polynomial.
        ' This version is an extension of SolvePolyRegLu, which
        ' adds one step of iterative improvement.
        '
        ' Y_j = B_0 + B_1*x_j + B_2*x_j^2 + ... + B_i*x_j^i for i = 0 to nOrder.
        '
        ' The equation can be solved by multiplying both sides by:
        '   X-t
        '   X-t Y = X-t X B
        ' and then inverting for
		'   (X-t X)^-1 (X-t Y) = B
        Dim LHSorig(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim DesignMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim LHSmat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim BOrig() As Double
        Dim nMatlen As Integer = nOrder + 1
        ReDim BOrig(1)
        BOrig(1) = 0.0
        Dim pivotIndex() As Integer
        Dim FactorRow As Double
        Dim counter_i, counter_j As Integer
        Dim errCount As Integer = GetErrorCount()
        FactorRow = 1.0
        ReDim DesignMat(X.GetUpperBound(0), nMatlen - 1)
        ReDim pivotIndex(nMatlen - 1)

        'Build the matrix of the powers of X
        For counter_i = 0 To X.Length - 1
            For counter_j = 0 To nMatlen - 1
                If counter_j = 0 Then
                    DesignMat(counter_i, counter_j) = 1.0
                ElseIf counter_j = 1 Then
                    DesignMat(counter_i, counter_j) = X(counter_i)
                Else
                    'Computing X^j, a table lookup might be faster for small values
                    DesignMat(counter_i, counter_j) = System.Math.Pow(X(counter_i), counter_j)
                End If
            Next
        Next
        MatTrans(DesignMat, TransMat)      ' X-t = TransMat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultMat(TransMat, DesignMat, LHSmat) ' X-t X = LHSmat
        ' The copy comes before LuDecomp overwrites LHSmat, because LuImprove needs the unfactored
        ' X-t X.
        DuplicateMat(LHSmat, LHSorig)
        If GetErrorCount() > errCount Then Exit Sub

        MatMultVect(TransMat, Y, B)       ' X-t Y = B
        DuplicateVector(B, BOrig)
        If GetErrorCount() > errCount Then Exit Sub

        'Now, solve LHSmat b = RHSvect using LU.
        LuDecomp(LHSmat, nMatlen, pivotIndex, FactorRow)
        If GetErrorCount() > errCount Then Exit Sub
        LuImprove(LHSorig, LHSmat, pivotIndex, BOrig, B, nMatlen)
    End Sub


    Public Shared Sub SolveMultiRegSvd(ByRef X(,) As Double, ByRef Y() As Double, ByVal nNumIndependentVars As Integer, ByRef B() As Double, ByRef Coeff() As Double)
		' Solves a multiple linear regression using the svd algorithm.
		' This can minimize round-off errors and is always a least-squared solution.
		' B receives X-t Y and Coeff is the solution vector.
        '
        ' The equation is solved by multiplying both sides by:
        '   X-t
        '   X-t Y = X-t X B
        ' and then inverting for
		'   (X-t X)^-1 (X-t Y) = B
        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim LHSmat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim SVD_Mat(,) As Double
        Dim SVD_Vect() As Double
        Dim lastErr As Integer
        Dim Nmatlen As Integer = nNumIndependentVars + 1
        ReDim SVD_Vect(Nmatlen - 1)
        ' SVD_Mat has one row more than SvdDecomp uses; only its first Nmatlen rows are read and
        ' written.
        ReDim SVD_Mat(Nmatlen, Nmatlen - 1)
        lastErr = GetErrorCount()
        MatTrans(X, TransMat)               ' X-t = TransMat
        If GetErrorCount() > lastErr Then Exit Sub
        MatMultMat(TransMat, X, LHSmat)     ' X-t X = LHSmat
        If GetErrorCount() > lastErr Then Exit Sub
        ' B receives X-t Y and keeps it. The coefficients go to Coeff, which SvdBackSubst resizes
        ' to Nmatlen elements.
        MatMultVect(TransMat, Y, B)         ' X-t Y = B
        If GetErrorCount() > lastErr Then Exit Sub

		' Now, perform SvdDecomp on LHSmat.
        'This is done in place so the data are actually overwritten
        SvdDecomp(LHSmat, Nmatlen, Nmatlen, SVD_Vect, SVD_Mat)
        ' After this call LHSmat holds U, not X-t X.
        If GetErrorCount() > lastErr Then Exit Sub

		' Now, solve LHSmat b = RHSvect using SVD.
		SvdBackSubst(LHSmat, SVD_Vect, SVD_Mat, B, Coeff, Nmatlen, Nmatlen)

    End Sub

    Public Shared Sub SolvePolyRegSvd(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, ByRef B() As Double, ByRef Coeff() As Double)
		' Solves a polynomial regression using the svd algorithm.
		' This can minimize round-off errors and is always a least-squared solution.
		' X are the independant values, Y are the dependant values.
		' B receives X-t Y and Coeff is the solution vector.
		'
		' Y_j = B_0 + B_1*x_j + B_2*x_j^2 + ... + B_i*x_j^i for i = 0 to nOrder.
		'
		' The equation is solved by multiplying both sides by:
		'   X-t
		'   X-t Y = X-t X B
		' and then inverting for
		'   (X-t X)^-1 (X-t Y) = B
        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim DesignMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim LHSmat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim SVD_Mat(,) As Double
        Dim SVD_Vect() As Double
        Dim errCount As Integer
        Dim nMatLen As Integer = nOrder + 1
        ReDim SVD_Vect(nMatLen - 1)
        ' Same sizing as in SolveMultiRegSvd: one spare row in SVD_Mat.
        ReDim SVD_Mat(nMatLen, nMatLen - 1)
        errCount = GetErrorCount()

        'Build the matrix of the powers of X
        ReDim DesignMat(X.GetUpperBound(0), nMatLen - 1)
        For i As Integer = 0 To X.Length - 1
            For j As Integer = 0 To nMatLen - 1
                If (j = 0) Then
                    DesignMat(i, j) = 1.0
                ElseIf (j = 1) Then
                    DesignMat(i, j) = X(i)
                Else
                    'Computing X^j, a table lookup might be faster for small values
                    DesignMat(i, j) = System.Math.Pow(X(i), j)
                End If
            Next
        Next
        MatTrans(DesignMat, TransMat)            ' X-t = TransMat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultMat(TransMat, DesignMat, LHSmat)  ' X-t X = LHSmat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultVect(TransMat, Y, B)              ' X-t Y = B
        If GetErrorCount() > errCount Then Exit Sub

		' Now, perform SvdDecomp on LHSmat.
        'This is done in place so the data are actually overwritten
        SvdDecomp(LHSmat, nMatLen, nMatLen, SVD_Vect, SVD_Mat)
        ' LHSmat now holds U. B still holds X-t Y, and the coefficients go to Coeff.
        If GetErrorCount() > errCount Then Exit Sub

		' Now, solve LHSmat b = RHSvect using SVD.
		SvdBackSubst(LHSmat, SVD_Vect, SVD_Mat, B, Coeff, nMatLen, nMatLen)

    End Sub

    Public Shared Sub SolveMultiRegQr(ByRef X(,) As Double, ByRef Y() As Double, ByVal nNumIndependentVars As Integer, ByRef Coeff() As Double)
        ' Solves a multiple linear regression for a vector Coeff, 
        ' given a matrix X of independent variables and a vector Y of 
        ' dependent variables, using the QR decomposition.
        ' X are the independent variables. X_i[] is the ith independent variable.
        ' Y are the dependent variables.
        ' Coeff is the solution vector

        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim MatResult(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim CVectVar(), DVectVar() As Double
        Dim bIsSingular As Boolean
        Dim CoeffCount As Integer = nNumIndependentVars + 1 ' Set to right dimension
        Dim errCount As Integer = GetErrorCount()
        bIsSingular = False
        ReDim CVectVar(CoeffCount - 1)
        ReDim DVectVar(CoeffCount - 1)

        ' First, prepare LHS matrix.  Compute X-t as TransMat, and then
        ' X-t X as MatResult
        MatTrans(X, TransMat) ' X-t = TransMat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultMat(TransMat, X, MatResult) ' X-t X = MatResult
        If GetErrorCount() > errCount Then Exit Sub

        ' Now, prepare RHS vector.  Compute 
        ' X-t Y = Coeff vector
        MatMultVect(TransMat, Y, Coeff)
        If GetErrorCount() > errCount Then Exit Sub

        ' Perform QR decomposition 
        QrDecomp(MatResult, CVectVar, DVectVar, CoeffCount, bIsSingular)
        If GetErrorCount() > errCount OrElse bIsSingular Then Exit Sub

        ' Now, solve LHSmat b = RHSvect using QR  
        QrSolve(MatResult, CVectVar, DVectVar, Coeff, CoeffCount)
    End Sub

    Public Shared Sub SolvePolyRegQr(ByRef X() As Double, ByRef Y() As Double, ByVal nOrder As Integer, ByRef Coeff() As Double)
        ' Solves a polynomial regression for a vector Coeff,
        ' given a one-dimensional vector of independent values X and a vector of 
        ' dependent values Y.  Coeff holds all the polynomial coefficients, and
        ' nOrder holds the order of the polynomial.

        Dim TransMat(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim DesignMat(,) As Double
        Dim MatResult(,) As Double = {{1.0, 2.0}, {3.0, 4.0}}
        Dim CVectVar(), DVectVar() As Double
        Dim bIsSingular As Boolean
        Dim CoeffCount As Integer = nOrder + 1
        Dim counter_i, counter_j As Integer
        Dim errCount As Integer = GetErrorCount()
        bIsSingular = False
        ReDim CVectVar(CoeffCount - 1)
        ReDim DVectVar(CoeffCount - 1)

        'Build the matrix of the powers of X
        ReDim DesignMat(X.GetUpperBound(0), CoeffCount - 1)
        For counter_i = 0 To X.Length - 1
            For counter_j = 0 To CoeffCount - 1
                If (counter_j = 0) Then ' Set to 1.0 for constant terms
                    DesignMat(counter_i, counter_j) = 1.0
                ElseIf (counter_j = 1) Then ' linear terms are x values
                    DesignMat(counter_i, counter_j) = X(counter_i)
                Else
                    ' Computing X^j.  We could look up 
                    ' values in a table of small values for speed
                    DesignMat(counter_i, counter_j) = System.Math.Pow(X(counter_i), counter_j)

                End If
            Next
        Next

        MatTrans(DesignMat, TransMat) ' X-t = TransMat
        If GetErrorCount() > errCount Then Exit Sub
        MatMultMat(TransMat, DesignMat, MatResult) ' X-t X = MatResult
        If GetErrorCount() > errCount Then Exit Sub
        ' As in SolveMultiRegQr, Coeff holds X-t Y until QrSolve runs. A singular X-t X leaves it
        ' that way without a log entry.
        MatMultVect(TransMat, Y, Coeff) ' X-t Y = Coeff
        If GetErrorCount() > errCount Then Exit Sub

        ' Perform QR decomp
        QrDecomp(MatResult, CVectVar, DVectVar, CoeffCount, bIsSingular)
        If GetErrorCount() > errCount OrElse bIsSingular Then Exit Sub

        ' Now, solve LHSmat b = RHSvect using QR
        QrSolve(MatResult, CVectVar, DVectVar, Coeff, CoeffCount)
    End Sub


    ' ///////////////////
    ' Initialization
    ' ///////////////////
    Public Shared Sub Initialize()
        ' Does any initialization
        ' Reset errors
        ResetErrors()

        ' Calling Initialize again clears the error log and undoes any SetBadDataVal.
        mfBadDataVal = DEF_BAD_VAL

        ' Create power-of-two tables
        InitShiftData()
    End Sub

End Class
