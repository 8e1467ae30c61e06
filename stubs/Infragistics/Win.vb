' Stands in for Infragistics.Win (ValueList, ValueListItem, Appearance) of the Infragistics WinForms controls.
Namespace Infragistics.Win

    ''' <summary>A list of value/text pairs (applications, usages, modes...).</summary>
    Public Class ValueList
        Public ReadOnly Property ValueListItems As New ValueListItemsCollection
    End Class

    Public Class ValueListItem
        Public Property DataValue As Object
        Public Property DisplayText As String

        Public Sub New()
        End Sub

        Public Sub New(ByVal dataValue As Object, ByVal displayText As String)
            Me.DataValue = dataValue
            Me.DisplayText = displayText
        End Sub

        Public Overrides Function ToString() As String
            Return DisplayText
        End Function
    End Class

    Public Class ValueListItemsCollection
        Inherits System.Collections.ObjectModel.Collection(Of ValueListItem)

        Public Overloads Function Add(ByVal dataValue As Object, ByVal displayText As String) As ValueListItem
            Dim item As New ValueListItem(dataValue, displayText)
            Add(item)
            Return item
        End Function
    End Class

    ''' <summary>Colours and image of a tool.</summary>
    Public Class Appearance
        Public Property ForeColor As System.Drawing.Color
        Public Property Image As Object
    End Class

End Namespace
