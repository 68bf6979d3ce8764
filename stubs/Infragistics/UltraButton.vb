' Stand-in for the Infragistics Windows Forms button (Infragistics.Win.Misc.UltraButton): a plain Windows Forms button.
Namespace Infragistics.Win.Misc

    ''' <summary>A push button; everything comes from Button.</summary>
    Public Class UltraButton
        Inherits Button
    End Class

End Namespace
