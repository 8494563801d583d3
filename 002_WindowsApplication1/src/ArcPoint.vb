' Plain data holder with X, Y, A doubles and integer Q; no logic.
Option Strict Off
Option Explicit On
Public Class ArcPoint
	Property X As Double
	Property Y As Double
	Property Q As Integer
	Property A As Double
End Class
