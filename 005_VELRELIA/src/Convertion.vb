Imports VELRELIA.GridPIC.GridPic
Imports VELRELIA.DriverPIC.CartePIC

Public Class Convertion

#Region "Fonctions Partagées"

    ''' <summary>Permet de ne conserver que les caractères alphanumériques dans une chaîne de caractères ainsi que les exceptions passées par paramétres</summary>
    ''' <param name="Chaine">Chaine de caractères à transformer</param>
    ''' <param name="Exceptions">Autres caracteres alphanum autorisés en plus des chiffres et lettres de base</param>
    ''' <returns>La chaîne de caractère contenant exclusivement des caractères alphanumérique</returns>
    ''' <remarks></remarks>
    Public Shared Function AlphaNumericOnly(ByVal Chaine As String, ByVal Exceptions As String) As String

        'Déclaration des variables
        Dim Cpt As Integer
        ' Only these listed characters are removed; other symbols and accented letters other than
        ' à pass through. Of the control characters, only Chr(2) to Chr(15) are listed.
        Dim MaChaine As String = "&~#()_à=[]!:;.,?$%/\+-<>* " & Chr(2) & Chr(3) & Chr(4) & Chr(5) & Chr(6) & Chr(7) & Chr(8) & Chr(9) & Chr(10) & Chr(11) & Chr(12) & Chr(13) & Chr(14) & Chr(15)
        Dim str_result As String = ""

        Try
            'Suppression des exceptions des caractères à supprimer
            If Exceptions IsNot Nothing Then
                ' Each exception character is taken out of the removal set. Exceptions that are
                ' not in the set have no effect. For example, ("a-b c", "-") gives "a-bc".
                For Cpt = 0 To Exceptions.Length - 1
                    If MaChaine.IndexOf(Exceptions(Cpt)) <> -1 Then
                        MaChaine = MaChaine.Replace(Exceptions(Cpt), "")
                    End If
                Next
            End If

            'Traitement du text
            For Cpt = 0 To Chaine.Length - 1
                If MaChaine.IndexOf(Chaine(Cpt)) = -1 Then
                    str_result &= Chaine(Cpt)
                End If
            Next

            Return str_result
        Catch ex As Exception
            ' A Nothing Chaine fails inside the Try and yields an empty string, not an exception.
            Return ""
        End Try

    End Function

    ''' <summary>Permet de ne conserver que les caractères alphanumériques dans une chaîne de caractères</summary>
    ''' <param name="Chaine">Chaine de caractères à transformer</param>
    ''' <returns>La chaîne de caractère contenant exclusivement des caractères alphanumérique</returns>
    ''' <remarks>Supprime les caractères de contrôle</remarks>
    Public Shared Function AlphaNumericOnly(ByVal Chaine As String) As String

        'Suppression des caractères à supprimer
        Return AlphaNumericOnly(Chaine, Nothing)

    End Function

    ''' <summary>Permet de convertir un entier en Base2 en sa valeur décimale</summary>
    ''' <param name="Valeur">Entier en Base2 à convertir</param>
    ''' <returns>La valeur décimale de la chaine binaire</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertBase2To10(ByVal Valeur As String) As Integer

        Try
            ' The result string is converted back to Integer on return. Input that is not binary,
            ' or a value beyond Integer range, ends in -1. For example, "1010" gives 10.
            Return Convert.ToString(Convert.ToInt64(Valeur, 2), 10)
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>Permet de convertir un entier en Base16 en sa valeur décimale</summary>
    ''' <param name="Valeur">Entier en Base16 à convertir</param>
    ''' <returns>La valeur décimale de la chaine hexadécimale</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertBase16To10(ByVal Valeur As String) As Integer

        Try
            ' Same rules as the base 2 version. For example, "FF" gives 255, and "G1" gives -1.
            Return Convert.ToString(Convert.ToInt64(Valeur, 16), 10)
        Catch ex As Exception
            Return -1
        End Try

    End Function

    ''' <summary>Permet de convertir un entier en sa valeur hexadécimale sur n caractères</summary>
    ''' <param name="Valeur">Entier à convertir</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertBase10To16(ByVal Valeur As Integer, Optional ByVal NbCar As Integer = 2) As String

        'Déclaration des variables
        Dim hexa As String

        'Essai de conversion
        Try
            hexa = Convert.ToString(Convert.ToInt64(CStr(Valeur), 10), 16).ToUpper()
            ' Padding is applied only when NbCar is 2; any other NbCar returns the digits
            ' unpadded. For example, 10 gives "0A" and 255 gives "FF".
            If hexa.Length < 2 AndAlso NbCar = 2 Then hexa = "0" & hexa
            Return hexa

            'Echec de la Conversion - renvoi -1
        Catch ex As Exception
            ' On failure the text "-1" is returned, not a number.
            Return CStr(-1)
        End Try

    End Function

    ''' <summary>Permet de convertir le code type du périphérique dans le PIC en Type de périphérique dans le soft</summary>
    ''' <param name="lettreType">Lettre type sous forme de String</param>
    ''' <returns>TypePeriph</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertPICToPeriph(ByVal lettreType As String) As TypePeriph

        'Selon le Type de la lettre
        Select Case lettreType
            'Temperature
            Case "T"
                Return TypePeriph.Temperature
            'Boutons Poussoir M/A-A/M
            Case "A"
                Return TypePeriph.BoutPousoirMA
            'Ouverture/Fermeture
            Case "O"
                Return TypePeriph.OuvertFerme
            'Capteur de Pression
            Case "P"
                Return TypePeriph.Pression
            'Capteur de Débit
            Case "D"
                Return TypePeriph.Debit
            'Boucle 0 a 20mA
            Case "B"
                Return TypePeriph.Boucle0_20mA
            Case Else
                Return TypePeriph.NonDef
        End Select

    End Function

    ''' <summary>Permet de convertir le Type de périphérique dans le soft en code type du périphérique dans le PIC </summary>
    ''' <param name="lettreType">Lettre type sous forme de String</param>
    ''' <returns>TypePIC</returns>
    ''' <remarks></remarks>
    Public Shared Function ConvertPeriphToPIC(ByVal lettreType As String) As TypePIC

        'Selon le Type de la lettre
        Select Case lettreType
            'Boutons Poussoir M/A-A/M
            Case "A"
                Return TypePIC.BoutPousoirMA
            'Ouverture/Fermeture
            Case "O"
                Return TypePIC.OuvertFerme
            'Capteur de Pression
            Case "P"
                Return TypePIC.Pression
            'Capteur de Débit
            Case "D"
                Return TypePIC.Debit
            Case Else
                Return TypePIC.Inconnu
        End Select

    End Function


    ''' <summary>Permet de convertir un code CF en sa chaine ascii</summary>
    ''' <param name="CodeFonction">Code Fonction</param>
    ''' <returns>Chaine de Commande</returns>
    ''' <remarks></remarks>
    Public Shared Function CFtoString(ByVal CodeFonction As CF) As String

        'Déclaration des variables
        Dim Cmd As String

        ' Several codes share one letter: S is used for Declencher, RAZ_Afficheur, Totaliser and
        ' Depiler, and X is used for Afficher and RAZ_Depileur. The letter alone therefore cannot
        ' identify the code. Aucune yields "".
        Select Case CodeFonction
            Case Convertion.CF.Interroger
                Cmd = "Y"
            Case Convertion.CF.Afficher
                Cmd = "X"
            Case Convertion.CF.Autoconfig
                Cmd = "Z"
            Case Convertion.CF.Buzzer_Off
                Cmd = "V"
            Case Convertion.CF.Buzzer_On
                Cmd = "W"
            Case Convertion.CF.Declencher
                Cmd = "S"
            Case Convertion.CF.Synchro_Heure
                Cmd = "Q"
            Case Convertion.CF.RAZ_Afficheur
                Cmd = "S"
            Case Convertion.CF.Relais_Repos
                Cmd = "R"
            Case Convertion.CF.Relais_Travail
                Cmd = "T"
            Case Convertion.CF.Totaliser
                Cmd = "S"
            Case Convertion.CF.RelaisRC3_Travail
                Cmd = "P+"
            Case Convertion.CF.RelaisRC3_Repos
                Cmd = "P-"
            Case Convertion.CF.Depiler
                Cmd = "S"
            Case Convertion.CF.RAZ_Depileur
                Cmd = "X"
            Case Else
                Cmd = ""
        End Select

        Return Cmd
    End Function

    ''' <summary>Permet de retirer les accents d'un texte</summary>
    ''' <param name="Chaine">Chaine à formatter</param>
    ''' <returns>Chaine sans accent</returns>
    ''' <remarks></remarks>
    Public Shared Function SansAccent(ByVal Chaine As String) As String

        'Déclaration des variables
        Dim Accents As String
        Dim Replacement As String
        Dim cpt As Integer

        ' Accents and Replacement must stay the same length and aligned position by position; each
        ' character is swapped for the one at the same index.
        Accents = "ÀÁÂÃÄÅàáâãäåÒÓÔÕÖØòóôõöøÈÉÊËèéêëÇçÌÍÎÏìíîïÙÚÛÜùúûüÿÑñ"
        Replacement = "AAAAAAaaaaaaOOOOOOooooooEEEEeeeeCcIIIIiiiiUUUUuuuuyNn"

        'Remplacement des accents
        For cpt = 0 To Accents.Length - 1
            ' There is no Try here, so a Nothing Chaine raises to the caller.
            Chaine = Chaine.Replace(Accents(cpt), Replacement(cpt))
        Next

        Return Chaine

    End Function

    Private Const FILE_LOG As String = "LogVELRELIA.txt"
    ''<summary>Ajoute une entrée dans le log</summary>
    Public Shared Sub LogTrans(ByVal txt As String)

        ' The log sits in the application's own directory.
        Dim path = String.Format("{0}\{1}", My.Application.Info.DirectoryPath, FILE_LOG)
        Dim stream As System.IO.FileStream
        Dim sw As System.IO.StreamWriter

        Try
            ' ReadWrite sharing lets other readers and writers keep the file open while logging.
            stream = New System.IO.FileStream(path, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
            ' Past 500000 bytes the file is renamed with a timestamp and a fresh file is started.
            ' For example, LogVELRELIA-2024-01-31_235959.txt.
            If stream.Length > 500000 Then
                stream.Close()
                Dim newpath As String = ""

                newpath = System.IO.Path.GetDirectoryName(path)
                newpath &= "\" & System.IO.Path.GetFileNameWithoutExtension(path)
                newpath &= "-" & Date.Now.ToString("yyyy-MM-dd_HHmmss")
                newpath &= System.IO.Path.GetExtension(path)
                Try
                    ' If the rename fails, the Finally reopens the same path and writing continues
                    ' on the oversized file.
                    System.IO.File.Move(path, newpath)
                Catch
                Finally
                    stream = New System.IO.FileStream(path, System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite)
                End Try
            End If
            sw = New System.IO.StreamWriter(stream)
            If stream.CanWrite Then
                sw.Write(Now.ToString & " " & txt & vbCrLf)
            Else
                Throw New Exception("Impossible d'écrire dans le fichier " & path)
            End If
            sw.Close()
            stream.Close()
        Catch ex As Exception
        Finally
            sw = Nothing
            stream = Nothing
        End Try
    End Sub

#End Region

#Region "Enumerations"

    ''' <summary>Enumération des codes Fonction des commandes</summary>
    Public Enum CF As Integer
        ''' <summary>
        ''' Aucune has no command letter in CFtoString.
        ''' </summary>
        Aucune = 0
        Interroger = 1
        Autoconfig = 2
        Relais_Travail = 3
        Relais_Repos = 4
        Synchro_Heure = 5
        Buzzer_On = 6
        Buzzer_Off = 7
        RAZ_Afficheur = 8
        Afficher = 9
        Declencher = 10
        Totaliser = 11
        RelaisRC3_Travail = 12
        RelaisRC3_Repos = 13
        Depiler = 14
        RAZ_Depileur = 15
    End Enum

#End Region

End Class
