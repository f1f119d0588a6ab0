' Holds a scroll bar's size, mask, range, page, position and track position as public integers.
Namespace Control.ListView
Public Class SCROLLINFO
    Public cbSize As Integer
    Public fMask As Integer
    Public nMin As Integer
    Public nMax As Integer
    Public nPage As Integer
    Public nPos As Integer
    Public nTrackPos As Integer
End Class
End Namespace
