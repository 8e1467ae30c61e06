' Stands in for Infragistics.Win.UltraWinToolbars (menu tools and their manager) of the Infragistics WinForms controls.
Namespace Infragistics.Win.UltraWinToolbars

    ''' <summary>A menu or toolbar tool.</summary>
    Public Class ToolBase
        Public ReadOnly Property Key As String
        Public ReadOnly Property SharedProps As New SharedProps
        Public Property ToolbarsManager As UltraToolbarsManager

        Public Sub New(ByVal key As String)
            Me.Key = key
        End Sub
    End Class

    Public Class SharedProps
        Public Property Enabled As Boolean = True
        Public ReadOnly Property AppearancesSmall As New ToolAppearances
        Public ReadOnly Property AppearancesLarge As New ToolAppearances
    End Class

    Public Class ToolAppearances
        Public ReadOnly Property Appearance As New Infragistics.Win.Appearance
        Public ReadOnly Property AppearanceOnMenu As New Infragistics.Win.Appearance
        Public ReadOnly Property AppearanceOnToolbar As New Infragistics.Win.Appearance
    End Class

    ''' <summary>Holds the tools of a form, by key.</summary>
    Public Class UltraToolbarsManager
        Inherits System.ComponentModel.Component

        Public ReadOnly Property Tools As New ToolsCollection(Me)
    End Class

    Public Class ToolsCollection
        Inherits System.Collections.ObjectModel.KeyedCollection(Of String, ToolBase)
        Private ReadOnly _Manager As UltraToolbarsManager

        Public Sub New(ByVal manager As UltraToolbarsManager)
            _Manager = manager
        End Sub

        Protected Overrides Function GetKeyForItem(ByVal item As ToolBase) As String
            Return item.Key
        End Function

        Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As ToolBase)
            item.ToolbarsManager = _Manager
            MyBase.InsertItem(index, item)
        End Sub
    End Class

End Namespace
