' Queries a printer over an Rs232 port and decodes its status reply into flags. Refresh, and every
' read of DataChanged, sends the three-byte command {16, 4, 20} and waits about one second for a
' reply. A six-byte reply is decoded into paper, motor, button and error flags plus a
' newline-separated error message. A hashtable keeps the last decoded values so that DataChanged
' reports whether anything differs from the previous successful query. The other properties only
' return what the last query stored.
Imports VELRELIA.Port
Imports VELRELIA.Conversion

Public Class EtatPrinterEventArgs
    Inherits System.EventArgs

    Private _COMPrinter As Rs232
    ''' <summary>
    ''' Holds the last reported value of each status field, keyed by property name; it stays empty
    ''' until the first successful query.
    ''' </summary>
    Private _htbEtat As New Hashtable

    Private _BourragePapier As Boolean
    Private _BoutonFEED As Boolean
    Private _BoutonPRINT As Boolean
    Private _DataChanged As Boolean
    Private _Erreur As Boolean
    Private _ErreurMsg As String
    Private _FinDeRouleau As Boolean
    Private _MoteurEnRotation As Boolean
    Private _PasDePapier As Boolean
    Private _PapierEnPosition As Boolean

    ''' <summary>
    ''' No query is made here, so every flag reads False and ErreurMsg reads Nothing until Refresh
    ''' or DataChanged runs.
    ''' </summary>
    Sub New(ByVal COM As Rs232)
        _COMPrinter = COM
    End Sub

    ReadOnly Property BourragePapier() As Boolean
        Get
            Return _BourragePapier
        End Get
    End Property

    ReadOnly Property BoutonFEED() As Boolean
        Get
            Return _BoutonFEED
        End Get
    End Property

    ReadOnly Property BoutonPRINT() As Boolean
        Get
            Return _BoutonPRINT
        End Get
    End Property
    ReadOnly Property DataChanged() As Boolean
        Get
            ' Each read performs a full serial query; if no valid reply arrives, the value set by
            ' the last successful query is returned unchanged.
            Refresh()
            Return _DataChanged
        End Get
    End Property
    ReadOnly Property Erreur() As Boolean
        Get
            Return _Erreur
        End Get
    End Property
    ReadOnly Property ErreurMsg() As String
        Get
            Return _ErreurMsg
        End Get
    End Property
    ReadOnly Property FinDeRouleau() As Boolean
        Get
            Return _FinDeRouleau
        End Get
    End Property
    ReadOnly Property MoteurEnRotation() As Boolean
        Get
            Return _MoteurEnRotation
        End Get
    End Property
    ReadOnly Property PasDePapier() As Boolean
        Get
            Return _PasDePapier
        End Get
    End Property
    ReadOnly Property PapierEnPosition() As Boolean
        Get
            Return _PapierEnPosition
        End Get
    End Property

    Private Function EtatChange() As Boolean
        ' The first successful query only seeds the table and reports a change.
        If _htbEtat.Count = 0 Then
            _htbEtat.Add("PasDePapier", _PasDePapier)
            _htbEtat.Add("FinDeRouleau", _FinDeRouleau)
            _htbEtat.Add("PapierEnPosition", _PapierEnPosition)
            _htbEtat.Add("BourragePapier", _BourragePapier)
            _htbEtat.Add("MoteurEnRotation", _MoteurEnRotation)
            _htbEtat.Add("BoutonFEED", _BoutonFEED)
            _htbEtat.Add("BoutonPRINT", _BoutonPRINT)
            _htbEtat.Add("Erreur", _Erreur)
            _htbEtat.Add("ErreurMsg", _ErreurMsg)
            Return True
        End If
        ' Every entry is checked, and each differing entry is stored with its new value.
        Dim changed As Boolean = False
        changed = PropertyChanged("PasDePapier", _PasDePapier) Or changed
        changed = PropertyChanged("FinDeRouleau", _FinDeRouleau) Or changed
        changed = PropertyChanged("PapierEnPosition", _PapierEnPosition) Or changed
        changed = PropertyChanged("BourragePapier", _BourragePapier) Or changed
        changed = PropertyChanged("MoteurEnRotation", _MoteurEnRotation) Or changed
        changed = PropertyChanged("BoutonFEED", _BoutonFEED) Or changed
        changed = PropertyChanged("BoutonPRINT", _BoutonPRINT) Or changed
        changed = PropertyChanged("Erreur", _Erreur) Or changed
        changed = PropertyChanged("ErreurMsg", _ErreurMsg) Or changed
        Return changed
    End Function

    Private Sub InitEtatPrinter()
        Try
            Dim Etat() As Byte = GetEtatPrinter(New Byte() {16, 4, 20})
            ' Only a six-byte reply is decoded, and bytes 0 and 1 are not read; a reply of any
            ' other length leaves all flags as they were.
            If Not Etat Is Nothing AndAlso Etat.Length = 6 Then
                _ErreurMsg = ""
                _Erreur = False

                _PasDePapier = (Etat(2) And 1) = 1
                _FinDeRouleau = (Etat(2) And 4) = 4
                _PapierEnPosition = (Etat(2) And 32) = 32

                _BourragePapier = (Etat(3) And 2) = 2
                _MoteurEnRotation = (Etat(3) And 8) = 8
                _BoutonFEED = (Etat(3) And 32) = 32
                _BoutonPRINT = (Etat(3) And 64) = 64

                ' Each error bit appends one line. With byte 4 = 9 (masks 1 and 8) and byte 5 = 0,
                ' the message has two lines and Erreur is True.
                If (Etat(4) And 1) = 1 Then
                    _ErreurMsg &= "Température élevée" & ControlChars.NewLine
                    _Erreur = True
                End If
                If (Etat(4) And 8) = 8 Then
                    _ErreurMsg &= "Tension d'alimentation élevée" & ControlChars.NewLine
                    _Erreur = True
                End If

                If (Etat(5) And 1) = 1 Then
                    _ErreurMsg &= "Erreur sur coupe papier" & ControlChars.NewLine
                    _Erreur = True
                End If
                If (Etat(5) And 4) = 4 Then
                    _ErreurMsg &= "RAM en erreur" & ControlChars.NewLine
                    _Erreur = True
                End If
                If (Etat(5) And 8) = 8 Then
                    _ErreurMsg &= "EEPROM en erreur" & ControlChars.NewLine
                    _Erreur = True
                End If

                _DataChanged = EtatChange()
            End If
        Catch ex As Exception
            System.Console.WriteLine("(InitEtatPrinter) " & ex.Message)
        End Try
    End Sub

    Private Function GetEtatPrinter(ByVal command() As Byte) As Byte()
        Dim dtDebut As DateTime = DateTime.Now
        Dim trame As Byte() = command
        ' Opening and writing happen outside the retry loop, so a failure there propagates to the
        ' handler in InitEtatPrinter.
        If Not _COMPrinter.IsOpen Then _COMPrinter.Open()
        _COMPrinter.Write(trame)
        Dim out() As Byte
        ' Reads are retried, with any exception logged, until one second has passed since the call
        ' started.
        Do
            Try
                _COMPrinter.Read(6)
                out = _COMPrinter.InputStream
                ' The port is closed once a reply is read, or after the deadline. It is reopened
                ' only by the next call of this function.
                If Not out Is Nothing AndAlso out.Length > 0 Then
                    _COMPrinter.Close()
                    Return out
                End If
            Catch ex As Exception
                System.Console.WriteLine("GetStatusPrinter : " & ex.Message)
            End Try
        Loop While DateTime.Now <= dtDebut.AddSeconds(1)
        If _COMPrinter.IsOpen Then _COMPrinter.Close()
        Return Nothing
    End Function

    Private Function PropertyChanged(ByVal Name As String, ByVal Value As Object) As Boolean
        ' The table entry and the new value are compared late-bound; a value that is neither
        ' Boolean nor String always lands in the last branch and counts as changed.
        If TypeOf Value Is Boolean AndAlso _htbEtat(Name) = CType(Value, Boolean) Then
            Return False
        ElseIf TypeOf Value Is String AndAlso _htbEtat(Name) = CType(Value, String) Then
            Return False
        Else
            _htbEtat.Item(Name) = Value
            _DataChanged = True
            Return True
        End If
    End Function

    Public Sub Refresh()
        ' Without a port this does nothing, so all flags and DataChanged keep their values.
        If Not _COMPrinter Is Nothing Then InitEtatPrinter()
    End Sub
End Class
