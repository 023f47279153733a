' Reads and sets the device's local clock through coredll's GetLocalTime and SetLocalTime,
' returning the time and date as padded strings. The setters read the current time first and
' change only the fields they are given, so the other fields, milliseconds included, keep their
' current values.
Imports System.Runtime.InteropServices

Namespace SysTime

Public Class SysTime

    ''' <summary>
    ''' Eight 16-bit fields in the order the native SYSTEMTIME layout uses; reordering them would
    ''' break the marshaling.
    ''' </summary>
    Public Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    <DllImport("coredll.dll", EntryPoint:="GetLocalTime")> _
    Private Shared Function GetLocalTime(ByRef time As SYSTEMTIME) As Boolean
    End Function

    <DllImport("coredll.dll", EntryPoint:="SetLocalTime")> _
    Private Shared Function SetLocalTime(ByRef time As SYSTEMTIME) As Boolean
    End Function

    Public Function GetTime() As String

        Dim time As New SYSTEMTIME

        GetLocalTime(time)
        ' Right("0" & n, 2) pads each part to two digits, so 7 becomes "07".
        Return Right("0" & time.wHour.ToString, 2) & ":" & Right("0" & time.wMinute.ToString, 2) & ":" & Right("0" & time.wSecond.ToString, 2)

    End Function

    Public Function GetDate() As String

        Dim time As New SYSTEMTIME
        GetLocalTime(time)

        ' Month, day and year order, with the year padded to four digits.
        Return Right("0" & time.wMonth.ToString, 2) & "." & Right("0" & time.wDay.ToString, 2) & "." & Right("000" & time.wYear.ToString, 4)

    End Function


    Public Sub SetTime(ByVal Hour As Integer, ByVal Minute As Integer, ByVal Second As Integer)
        Dim Time As New SYSTEMTIME
        GetLocalTime(Time)
        ' Convert.ToUInt16 throws OverflowException for negative values or values above 65535.
        Time.wHour = Convert.ToUInt16(Hour)
        Time.wMinute = Convert.ToUInt16(Minute)
        Time.wSecond = Convert.ToUInt16(Second)
        SetLocalTime(Time)
    End Sub


    Public Sub SetDate(ByVal Month As Integer, ByVal Day As Integer, ByVal Year As Integer)
        Dim Time As New SYSTEMTIME
        GetLocalTime(Time)
        Time.wMonth = Convert.ToUInt16(Month)
        Time.wDay = Convert.ToUInt16(Day)
        Time.wYear = Convert.ToUInt16(Year)
        SetLocalTime(Time)
    End Sub


End Class

End Namespace
