''' <summary>
''' Checks hsbmod.ColorDelta, which takes a formula mode and two Lab colours as L, a, b triples,
''' against fixed reference values. Modes 0, 3 and 15 are checked to four decimals, and mode 46 to
''' three because it rounds the hue, matching mode 3's 1.7387 on the first pair. A last pair shares
''' one hue with twice the chroma, where modes 15 and 46 must still give 0.4048 and 0.6208.
''' </summary>
Public Class ColorDeltaTests
    <Fact>
    Public Sub FormulasGiveThePublishedValues()
        Assert.Equal(2.0425, hsbmod.ColorDelta(0, 50, 2.6772, -79.7751, 50, 0, -82.7485), 4)
        Assert.Equal(1.7387, hsbmod.ColorDelta(3, 50, 2.6772, -79.7751, 50, 0, -82.7485), 4)
        Assert.Equal(1.4205, hsbmod.ColorDelta(3, 60.2574, -34.0099, 36.2677, 60.4626, -34.1751, 39.4387), 4)
        Assert.Equal(1.395, hsbmod.ColorDelta(15, 50, 2.6772, -79.7751, 50, 0, -82.7485), 4)
        Assert.Equal(1.391, hsbmod.ColorDelta(15, 60.2574, -34.0099, 36.2677, 60.4626, -34.1751, 39.4387), 4)
        ' Mode 46 rounds the hue to whole degrees.
        Assert.Equal(1.7387, hsbmod.ColorDelta(46, 50, 2.6772, -79.7751, 50, 0, -82.7485), 3)
        Assert.Equal(1.4282, hsbmod.ColorDelta(46, 60.2574, -34.0099, 36.2677, 60.4626, -34.1751, 39.4387), 3)
        ' Same hue, twice the chroma: rounding leaves the hue radicand just below zero.
        Assert.Equal(0.4048, hsbmod.ColorDelta(15, 50, 0.1, 0.4, 50, 0.2, 0.8), 4)
        Assert.Equal(0.6208, hsbmod.ColorDelta(46, 50, 0.1, 0.4, 50, 0.2, 0.8), 4)
    End Sub
End Class
