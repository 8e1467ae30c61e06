''' <summary>
''' Plain holder for the lift output states, the counterpart of EntreesDAP. EtatDAPEventArgs fills
''' it from the status frame, so every flag already reads as true when the output is on.
''' </summary>
Public Class SortiesDAP
    Property Buzzer As Boolean
    Property MarcheMoteur As Boolean
    Property Frein As Boolean
    Property Descente As Boolean
    Property Montee As Boolean
End Class
