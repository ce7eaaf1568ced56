' Decodes arrays of 16-bit words into digit strings, forwards polling messages to the XML backup
' store, and maps integers between their signed and unsigned 16-bit forms. Analyse0B picks its
' layout from the first word: 102 selects one fixed layout, and any other value selects another.
' Each routine here swallows its own errors instead of raising them.
Option Strict On
Option Explicit On

Imports System.Xml

Partial Public Class UCModbusNet
    Inherits UserControl
    Implements ComponentModel.INotifyPropertyChanged


    ''Gestion des datas speciale Legrand
    Private Function Analyse0B(ByRef data() As Int16) As String
        '89 83 22 23 3b 00 0e 00 15 00 00 16 00 02 00 00 20 00 00 00 - warning
        On Error GoTo Gestion_Err
        ' Each word is rendered by Hex$, padded by UC.COM.Zero, turned into a string by
        ' UC.COM.Binaire and then reversed.
        If data(0) = 102 Then
            Dim MSTemp As String = StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(1)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(2)), 2)))
            Dim Lctemp As String = StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(3)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(4)), 2)))
            ' Merges the two strings position by position. Where Lctemp has 0, the MSTemp
            ' character is kept. Otherwise 2 or 3 is written, so MS 1 with Lc 1 gives 3 and MS 0
            ' with Lc 1 gives 2.
            For I As Integer = 1 To 16 Step 1
                If Mid(Lctemp, I, 1) = "0" Then  ' Si conflit ou normal
                    Analyse0B &= (Mid(MSTemp, I, 1))
                Else
                    If Mid(MSTemp, I, 1) = "0" Then Analyse0B &= ("2") Else Analyse0B &= ("3")
                End If
            Next
            ' les huits bits manquants
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(5)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(6)), 2)))
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(7)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(8)), 2)))
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(9)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(10)), 2)))
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(11)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(12)), 2)))
            ' Tail words are read only when the array reaches them. data(13) and data(14) are
            ' merged the same way as the first pair, but over 8 positions.
            If Not UBound(data) < 14 Then
                MSTemp = StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(13)), 2)))
                Lctemp = StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(14)), 2)))
                For i As Integer = 1 To 8 Step 1
                    If Mid(Lctemp, i, 1) = "0" Then  ' Si conflit ou normal
                        Analyse0B &= (Mid(MSTemp, i, 1))
                    Else
                        If Mid(MSTemp, i, 1) = "0" Then Analyse0B &= ("2") Else Analyse0B &= ("3")
                    End If
                Next
            End If

            ' When data(15) is present, it is appended unmerged after a " - " separator.
            If Not UBound(data) < 15 Then
                Analyse0B &= " - "
                MSTemp = StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(15)), 2)))
                Analyse0B &= MSTemp
            End If

        Else
            ' Version nouvelle. c'est un update dynamique
            ' temp
            Analyse0B = StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(1)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(2)), 2)))
            ' physique
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(9)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(10)), 2)))
            ' logique
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(11)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(12)), 2)))
            ' This layout skips words 3 to 8. The tail appends data(18) reversed, then only the
            ' first two characters of data(17)'s string, reversed.
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(13)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(14)), 2)))
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(15)), 2))) & StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(16)), 2)))

            ' fourche########################################################################
            Analyse0B &= StrReverse(UC.COM.Binaire(UC.COM.Zero(Hex$(data(18)), 2))) & StrReverse(Mid(UC.COM.Binaire(UC.COM.Zero(Hex$(data(17)), 2)), 1, 2))
            ' fourche########################################################################
        End If
        ' Any error, such as an index beyond a short array, jumps past this line. The function
        ' then returns whatever string was built so far, or Nothing.
        Exit Function
Gestion_Err:
    End Function
    Private Sub writeEventToFile(ByRef oPolMsg As PollingMessage, ByRef oXmlToWrite As XmlDocument, ByRef oEndBatch As Boolean)
        On Error GoTo Gestion_Err
        ' Storage is skipped only when the batch is ending and no XML document was given.
        If Not (oEndBatch And oXmlToWrite Is Nothing) Then
            BackupXML.StorePollingToFile(oPolMsg, oXmlToWrite, oEndBatch, m_NetID)
        End If
        Exit Sub
Gestion_Err:

    End Sub
    ''' <summary>
    ''' Swaps between the signed and unsigned 16-bit views: -1 becomes 65535, 40000 becomes -25536,
    ''' and 0 to 32767 pass through unchanged. If CInt fails, Resume Next leaves iNum at 0, so 0 is
    ''' returned.
    ''' </summary>
    Private Function UnSign(ByRef Num As Object) As Object
        On Error Resume Next
        Dim iNum As Int32 = CInt(Num)
        If iNum < 0 Then Return iNum + 65536
        If iNum >= 0 And iNum <= 32767 Then
            Return iNum
        Else
            Return iNum - 65536
        End If
    End Function

End Class
