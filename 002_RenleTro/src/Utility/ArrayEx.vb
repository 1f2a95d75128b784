Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Text

Namespace Utility

<CLSCompliant(False)>
Public Class ArrayEx

  ''' <summary>
  ''' Two Nothing arrays count as equal here, because Compare returns 0 when both references are the
  ''' same.
  ''' </summary>
  Public Shared Function Equals(Of T As IComparable(Of T))(ByVal Data1 As T(), ByVal Data2 As T()) As Boolean
    Return (Compare(Data1, Data2) = 0)
  End Function

  Public Shared Function Clone(Of T)(ByVal Array As T()) As T()
    If Array Is Nothing Then
      Return Nothing
    End If

    Dim newArray As T() = New T(Array.Length - 1) {}
    System.Array.Copy(Array, 0, newArray, 0, newArray.Length)
    Return newArray
  End Function

  ''' <summary>
  ''' Orders element by element. Nothing sorts before any array, and a shorter array that matches
  ''' the start of a longer one sorts first. For example, {1,2} against {1,2,3} gives -1.
  ''' </summary>
  Public Shared Function Compare(Of T As IComparable(Of T))(ByVal Data1 As T(), ByVal Data2 As T()) As Integer
    If Data1 Is Data2 Then
      Return 0
    End If

    If Data1 Is Nothing Then
      Return -1
    End If

    If Data2 Is Nothing Then
      Return 1
    End If

    ' This is the last index both arrays share. When either array is empty it is -1, so the loop
    ' does not run.
    Dim MinLen As Integer = Math.Min(Data1.Length, Data2.Length) - 1
    Dim Diff As Integer
    For i As Integer = 0 To MinLen
      Diff = Data1(i).CompareTo(Data2(i))
      If Diff <> 0 Then
        ' The raw CompareTo result is passed through, so callers should test only its sign.
        Return Diff
      End If
    Next i

    If (Data1.Length < Data2.Length) Then
      Return -1
    ElseIf (Data1.Length > Data2.Length) Then
      Return 1
    End If
    Return 0
  End Function

  ''' <summary>
  ''' DstArray must be at least as long as SrcArray. Only its first SrcArray.Length items are
  ''' reversed, and the rest stay as they were.
  ''' </summary>
  Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray As T(), ByRef DstArray As T())
    System.Array.Copy(SrcArray, DstArray, SrcArray.Length)
    System.Array.Reverse(DstArray, 0, SrcArray.Length)
  End Sub

  Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray As T(), ByRef DstArray As T(), ByVal Length As Integer)
    System.Array.Copy(SrcArray, DstArray, Length)
    System.Array.Reverse(DstArray, 0, Length)
  End Sub

  Public Shared Sub CopyAndReverse(Of T)(ByVal SrcArray As T(), ByVal SrcIndex As Integer, ByRef DstArray As T(), ByVal DstIndex As Integer, ByVal Length As Integer)
    System.Array.Copy(SrcArray, SrcIndex, DstArray, DstIndex, Length)
    System.Array.Reverse(DstArray, DstIndex, Length)
  End Sub

  Public Shared Function GetSubset(Of T)(ByVal Array As T(), ByVal Index As Integer, ByVal Length As Integer) As T()
    If Array Is Nothing Then
      Return Nothing
    End If

    Dim newArray As T() = New T(Length - 1) {}
    System.Array.Copy(Array, Index, newArray, 0, Length)
    Return newArray
  End Function

  Public Shared Function GetInReverse(Of T)(ByVal Array As T()) As T()
    If Array Is Nothing Then
      Return Nothing
    End If

    Return GetInReverse(Array, 0, Array.Length)
  End Function

  Public Shared Function GetInReverse(Of T)(ByVal Array As T(), ByVal Length As Integer) As T()
    If Array Is Nothing Then
      Return Nothing
    End If

    Return GetInReverse(Array, 0, Length)
  End Function

  Public Shared Function GetInReverse(Of T)(ByVal Array As T(), ByVal Index As Integer, ByVal Length As Integer) As T()
    If Array Is Nothing Then
      Return Nothing
    End If

    Dim newArray As T() = New T(Length - 1) {}
    ' Source item Index + Length - 1 ends up at position 0 of the new array.
    CopyAndReverse(Array, Index, newArray, 0, Length)
    Return newArray
  End Function

  Public Shared Sub PutInReverse(Of T)(ByVal SrcArray As T(), ByVal DstArray As T(), ByVal DstIndex As Integer)
    CopyAndReverse(SrcArray, 0, DstArray, DstIndex, SrcArray.Length)
  End Sub

  Public Shared Sub Append(Of T)(ByVal SrcArray As T(), ByRef DstArray As T())
    Dim OldLen As Integer = DstArray.Length
    ' ReDim Preserve builds a new array, so DstArray must be ByRef for the caller to receive the
    ' longer array.
    ReDim Preserve DstArray(DstArray.Length + SrcArray.Length - 1)
    System.Array.Copy(SrcArray, 0, DstArray, OldLen, SrcArray.Length)
  End Sub

  Public Shared Sub AppendAndReverse(Of T)(ByVal SrcArray As T(), ByRef DstArray As T())
    Dim OldLen As Integer = DstArray.Length
    ReDim Preserve DstArray(DstArray.Length + SrcArray.Length - 1)
    CopyAndReverse(SrcArray, 0, DstArray, OldLen, SrcArray.Length)
  End Sub

  Public Shared Function Join(Of T)(ByVal Data1 As T(), ByVal Data2 As T()) As T()
    If Data1 Is Nothing Then Data1 = New T() {}
    If Data2 Is Nothing Then Data2 = New T() {}
    Return Join(Data1, Data1.Length, Data2, Data2.Length)
  End Function

  ''' <summary>
  ''' Each count is taken from the start of its array and must not exceed that array's length. A
  ''' Nothing array is treated as empty, so its count must be 0.
  ''' </summary>
  Public Shared Function Join(Of T)(ByVal Data1 As T(), ByVal Data1Count As Integer, ByVal Data2 As T(), ByVal Data2Count As Integer) As T()
    If Data1 Is Nothing Then Data1 = New T() {}
    If Data2 Is Nothing Then Data2 = New T() {}
    Dim newData As T() = New T(Data1Count + Data2Count - 1) {}

    System.Array.Copy(Data1, 0, newData, 0, Data1Count)
    System.Array.Copy(Data2, 0, newData, Data1Count, Data2Count)

    Return newData
  End Function

  ''' <summary>
  ''' Each item is passed as {0}. For example, "&lt;{0}&gt;" with {1,2} gives "&lt;1&gt;,
  ''' &lt;2&gt;".
  ''' </summary>
  Public Shared Function Format(Of T)(ByVal CompositeFormat As String, ByVal Data As T(), Optional ByVal Separator As String = ", ") As String
    If ((Data Is Nothing) OrElse (Data.Length = 0)) Then Return ""
    If (Separator Is Nothing) Then Separator = ""

    Dim str As String = ""
    For i As Integer = 0 To (Data.Length - 1)
      'Note: Even though it is possible to omit the filler '{0}' in the CompositeFormat string (if this method is used incorrectly) results should be good
      'when used properly.  If '{0}' filler is omitted then format will result only in the original value of {0} in most cases (obviously).
      str = (str & String.Format(CompositeFormat, Data(i)) & Separator)
    Next i

    ' Removes the separator added after the last item. When the separator is empty there is
    ' nothing to remove.
    If Separator.Length > 0 Then str = str.Substring(0, str.Length - Separator.Length)
    Return str
  End Function

  ''' <summary>
  ''' Provides a string cast of all elements contained in passed array.
  ''' </summary>
  ''' <typeparam name="T">Type of array passed.  TypeOf T must inherit Iformattable.</typeparam>
  ''' <param name="Data">The array you wish to convert to an easily displayed representation.</param>
  ''' <param name="Format">Optional value that allows different formats to be specified.
  ''' If Format is missing then format will default to the "G" (general) format specifier.</param>
  ''' <param name="Separator">Optional value that defines the Separator string.
  ''' If ommitted the separator will default to ", " without the quotation marks.</param>
  ''' <returns>Returns a string representation of passed array.</returns>
  ''' <remarks></remarks>
  Public Shared Function AsString(Of T As IFormattable)(ByVal Data As T(), Optional ByVal Format As String = Nothing, Optional ByVal Separator As String = ", ") As String
    If ((Data Is Nothing) OrElse (Data.Length = 0)) Then Return ""
    If (Separator Is Nothing) Then Separator = ""

    Dim str As String = ""
    For i As Integer = 0 To (Data.Length - 1)
      ' A Nothing provider means the current culture, and a Nothing format means the type's
      ' general format.
      str = (str & Data(i).ToString(Format, Nothing) & Separator)
    Next i

    If Separator.Length > 0 Then str = str.Substring(0, str.Length - Separator.Length)
    Return str
  End Function

End Class

End Namespace
