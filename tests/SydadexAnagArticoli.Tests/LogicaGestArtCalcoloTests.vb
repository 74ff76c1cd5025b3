Imports Xunit

Public Class LogicaGestArtCalcoloTests
End Class
