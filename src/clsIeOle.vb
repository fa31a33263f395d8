''' <summary>
''' Pairs a late-bound browser reference with a typed WithEvents field for its events.
''' </summary>
Public Class clsIeOle
    Public IeObj As Object
    Public WithEvents IeEvt As SHDocVw.WebBrowser

End Class
