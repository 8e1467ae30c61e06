' Stands in for Infragistics.Win.UltraWinTabControl (UltraTab) of the Infragistics WinForms controls.
Namespace Infragistics.Win.UltraWinTabControl

    ''' <summary>A tab: its page is a plain WinForms panel.</summary>
    Public Class UltraTab
        Public ReadOnly Property TabPage As New System.Windows.Forms.Panel
    End Class

End Namespace
