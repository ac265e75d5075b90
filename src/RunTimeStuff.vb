' Returns a millisecond tick count, taken from the coredll.dll performance counter when both calls
' succeed, and from Environment.TickCount otherwise or when mode is 1.
Imports System.Drawing.Drawing2D
Imports System
Imports PocketZeusRunTime.KR.MainForm
Imports System.Reflection

Module RunTimeStuff
    Public tmainform As MainForm

    Declare Function QueryPerformanceCounter Lib "coredll.dll" (ByRef c As Int64) As Boolean
    Declare Function QueryPerformanceFrequency Lib "coredll.dll" (ByRef c As Int64) As Boolean


    Public Function GetMegaTicks(ByVal mode As Integer) As Int64
        Dim counter As Long
        Dim frequency As Long
        Dim ticks As Int64
        If mode = 1 Then
            ticks = Environment.TickCount
        Else
            If QueryPerformanceCounter(counter) And QueryPerformanceFrequency(frequency) Then
                ' The raw count becomes milliseconds: with a frequency of 3,000,000 the divisor is
                ' 3000, so a counter of 6,000,000 gives 2000.
                ticks = CLng((counter / (frequency / 1000)))
            Else
                ticks = Environment.TickCount
            End If
        End If
        Return ticks
    End Function


End Module
