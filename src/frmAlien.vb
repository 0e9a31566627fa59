''' <summary>
''' Declares the form class whose instance clsEarthlingCommand's constructor receives and stores.
''' </summary>
Public Class frmAlien

End Class
