Imports System.Text.RegularExpressions
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' Security holds one RC2 key and one IV per instance. It uses them to turn single strings into
''' uppercase hex ciphertext and back. The codifica_ and decodifica_ methods apply this to named
''' columns of the first table of a DataSet, rewriting each row in place. The class also derives
''' subscription codes from a name and an expiry date, builds SHA-512 hashes and random salts, and
''' checks and validates user passwords through the nested Passwords class.
''' </summary>
Public Class Security
    ''' <summary>
    ''' RC2 key bytes read by code and decode. defineKey replaces the array with 16 ASCII bytes,
    ''' which is the length of a 128-bit RC2 key.
    ''' </summary>
    Private _key1(15) As Byte
    ''' <summary>
    ''' RC2 initialisation vector. RC2 works on 8-byte blocks, so defineKey keeps this at exactly 8
    ''' bytes.
    ''' </summary>
    Private _key2(7) As Byte
    ''' <summary>
    ''' Targets of saveKey and sources for restoreKey. They are sized 16 and 8 so that an Array.Copy
    ''' of a live key and IV of those lengths fits exactly.
    ''' </summary>
    Private _key1_Saved(15) As Byte
    Private _key2_Saved(7) As Byte
    ''' <summary>
    ''' When True, code and decode hand back their input untouched unless the caller passes
    ''' always_encode or always_decode. Only the constructor sets it, so the choice is fixed for the
    ''' life of the instance.
    ''' </summary>
    Private no_encoding As Boolean
    ''' <summary>
    ''' Shared generator whose seed is the product of the current millisecond, second, minute and
    ''' hour at the moment the class is first used.
    ''' </summary>
    Public Shared randomizer As New Random(DateTime.Now.Millisecond * DateTime.Now.Second * DateTime.Now.Minute * DateTime.Now.Hour)

    ''' <summary>
    ''' The string's UTF-16 bytes are hashed with SHA-512, and the 64-byte digest is Base64-encoded
    ''' into 88 characters. Each of those characters is then replaced by its two-digit uppercase hex
    ''' code, so the result is always 176 hex characters. Codice depends on that length when it
    ''' picks positions between 1 and 176.
    ''' </summary>
    Private Function Hash(ByVal flatString As String) As String
        Dim data() As Byte = Encoding.Unicode.GetBytes(flatString)
        Dim h_data() As Byte
        Dim shash As New System.Security.Cryptography.SHA512Managed
        h_data = shash.ComputeHash(data)
        Dim hash_scrap As String
        hash_scrap = Convert.ToBase64String(h_data)
        Dim output As String = ""
        ' Uri.HexEscape returns "%XX" for an ASCII character, and Mid from position 2 keeps only
        ' the two hex digits. For example, "A" gives "%41" and adds "41". All Base64 characters
        ' are ASCII, so every step yields exactly two characters.
        For i As Integer = 1 To 88
            output = output & Mid(Uri.HexEscape(Mid(hash_scrap, i, 1)), 2, 2)
        Next
        Return output
    End Function

    ''' <summary>
    ''' Nine characters are picked from the 176-character hash of nome at positions that depend on
    ''' the expiry date. The same name and date always give the same uppercase hex code, and a
    ''' change of day, month or year moves every picked position. VerificaAbbonamento calls it once
    ''' per subscription tier.
    ''' </summary>
    Public Function Codice(ByVal nome As String, ByVal scadenza As DateTime) As String
        Dim scarto As String

        scarto = Hash(nome)
        Dim mese, ano, giorno, sequenza As Integer
        mese = scadenza.Month
        ano = scadenza.Year
        giorno = scadenza.Day

        ' The day becomes zero-based (0 to 30), so day 1 adds nothing to the starting position.
        giorno = giorno - 1

        ' Years before 2005 count as 2005 and add 0. Each later year moves the start by 12 places.
        ' Example: year 2006, month 3, day 15 gives ano 12, mese 3, giorno 14, so the base is 29
        ' and the nine positions are 29, 36, 43 and so on up to 85.
        If ano < 2005 Then ano = 2005
        ano = ano - 2005
        ano = ano * 12

        If mese < 1 Then mese = 1

        Dim result As String
        result = ""

        ' The nine positions are seven apart, starting at the base. One position above 176 is
        ' reduced once by 175, so 177 maps to 2. With year 2019, month 12, day 31 the base is 168
        ' + 12 + 30 = 210, which becomes 35. All positions stay within 1 to 176 only while the
        ' base is at most 295. Past that, Mid reads beyond the end and returns an empty string for
        ' those positions.
        For i As Integer = 0 To 8
            sequenza = ano + mese + giorno + i * 7
            If sequenza > 176 Then sequenza = sequenza - 175
            result = result & Mid(scarto, sequenza, 1)
        Next
        Return result
    End Function
    ''' <summary>
    ''' The code for the same name and expiry is recomputed under eleven one-letter prefixes, and
    ''' each result is compared with the supplied code. A match decides both the returned
    ''' description and which ByRef flags become "S". Every flag starts at "N", and the function
    ''' returns an empty string when no prefix matches, so callers can treat "" as a rejected code.
    ''' </summary>
    Public Function VerificaAbbonamento(ByVal codice As String, ByVal nome As String, ByVal scadenza As DateTime, ByRef Abbonato_Prontuario As String, ByRef Abbonato_Rete As String, ByRef Abbonato_SISS As String, ByRef Abbonato_SOLE As String, ByRef Abbonato_Base As String) As String
        Dim valoreAbbonamento As String
        valoreAbbonamento = ""
        Abbonato_Base = "N"
        Abbonato_Prontuario = "N"
        Abbonato_Rete = "N"
        Abbonato_SISS = "N"
        Abbonato_SOLE = "N"

        Dim v1, v2, v3, v4, v5, v6, v7, v8, v9, v10, v11 As String
        ' The name is trimmed and upper-cased before hashing, so " abc " and "ABC" give the same
        ' codes. The prefix letter is what gives each tier a different code for the same name and
        ' date.
        v1 = Me.Codice("0" & nome.Trim.ToUpper, scadenza)
        v2 = Me.Codice("A" & nome.Trim.ToUpper, scadenza)
        v3 = Me.Codice("B" & nome.Trim.ToUpper, scadenza)
        v4 = Me.Codice("C" & nome.Trim.ToUpper, scadenza)
        v5 = Me.Codice("D" & nome.Trim.ToUpper, scadenza)
        v6 = Me.Codice("E" & nome.Trim.ToUpper, scadenza)
        v7 = Me.Codice("F" & nome.Trim.ToUpper, scadenza)
        v8 = Me.Codice("G" & nome.Trim.ToUpper, scadenza)
        v9 = Me.Codice("H" & nome.Trim.ToUpper, scadenza)
        v10 = Me.Codice("I" & nome.Trim.ToUpper, scadenza)
        v11 = Me.Codice("L" & nome.Trim.ToUpper, scadenza)


        ' The supplied code is also trimmed and upper-cased. Codice only outputs uppercase hex, so
        ' a code typed in lower case still matches.
        If v1 = codice.Trim.ToUpper Then
            valoreAbbonamento = "0 (Base)"
            Abbonato_Base = "S"
        End If
        ' These are separate If blocks, not ElseIf. A later match replaces valoreAbbonamento, but
        ' any flag already set to "S" stays set. Every matching branch also sets Abbonato_Base.
        If v2 = codice.Trim.ToUpper Then
            valoreAbbonamento = "A (Aggiorn. Prontuario)"
            Abbonato_Prontuario = "S"
            Abbonato_Base = "S"
        End If
        If v3 = codice.Trim.ToUpper Then
            valoreAbbonamento = "B (Medicina di Rete)"
            Abbonato_Rete = "S"
            Abbonato_Base = "S"
        End If
        If v4 = codice.Trim.ToUpper Then
            valoreAbbonamento = "C (Prontuario + Rete)"
            Abbonato_Prontuario = "S"
            Abbonato_Rete = "S"
            Abbonato_Base = "S"
        End If
        If v5 = codice.Trim.ToUpper Then
            valoreAbbonamento = "D (SISS)"
            Abbonato_Base = "S"
        End If
        If v6 = codice.Trim.ToUpper Then
            valoreAbbonamento = "E (Prontuario)"
            Abbonato_Prontuario = "S"
            Abbonato_Base = "S"
        End If
        If v7 = codice.Trim.ToUpper Then
            valoreAbbonamento = "F (Prontuario + Rete)"
            Abbonato_Prontuario = "S"
            Abbonato_Rete = "S"
            Abbonato_Base = "S"
        End If
        If v8 = codice.Trim.ToUpper Then
            valoreAbbonamento = "G (SOLE)"
            Abbonato_SOLE = "S"
            Abbonato_Base = "S"
        End If
        If v9 = codice.Trim.ToUpper Then
            valoreAbbonamento = "H (Prontuario + SOLE)"
            Abbonato_Prontuario = "S"
            Abbonato_SOLE = "S"
            Abbonato_Base = "S"
        End If
        If v10 = codice.Trim.ToUpper Then
            valoreAbbonamento = "I (Prontuario + SOLE + Rete)"
            Abbonato_Prontuario = "S"
            Abbonato_SOLE = "S"
            Abbonato_Rete = "S"
            Abbonato_Base = "S"
        End If
        If v11 = codice.Trim.ToUpper Then
            valoreAbbonamento = "L (SOLE + Rete)"
            Abbonato_SOLE = "S"
            Abbonato_Rete = "S"
            Abbonato_Base = "S"
        End If

        ' Expiry is checked only after matching. A valid but expired code therefore returns
        ' "Scaduto il" plus the date in dd/MM/yyyy instead of "", and the Prontuario, SOLE, Rete
        ' and Base flags return to "N". Today is midnight of the current day, so an expiry that
        ' falls today still counts as valid. A code that matched nothing stays "" whatever the
        ' date.
        If scadenza < Today Then
            If valoreAbbonamento <> "" Then
                valoreAbbonamento = "Scaduto il " & scadenza.ToString("dd/MM/yyyy")
                Abbonato_Prontuario = "N"
                Abbonato_SOLE = "N"
                Abbonato_Rete = "N"
                Abbonato_Base = "N"
            End If
        End If

        Return valoreAbbonamento
    End Function
    ''' <summary>
    ''' Each character's Asc value is XORed with one of sixteen key bytes, chosen through a fixed
    ''' permutation, and the result is rebuilt with Chr. Running it again on its own output with the
    ''' same key restores the input. This works because the output has the same length, so it gets
    ''' the same rotation of the permutation, and XOR undoes itself.
    ''' </summary>
    Private Function xorString(ByVal inp As String, ByVal k As String) As String
        If inp = "" Then Return ""
        Dim i As Integer
        Dim maschera As String
        maschera = k
        ' A key shorter than 16 characters is replaced by a fixed 16-character mask. For a longer
        ' key, only its first 16 characters are read.
        If Len(k) < 16 Then maschera = "NONCENIENTEABCDF"

        Dim stringa As String
        stringa = inp
        Dim lunghezza As Integer
        lunghezza = Len(stringa)

        ' Only indexes 0 to 15 are filled, and nx only produces values in that range.
        Dim km(16) As Byte
        For i = 0 To 15
            km(i) = Asc(Mid(maschera, i + 1, 1))
        Next

        Dim nxmin() As Integer = {1, 6, 10, 2, 12, 8, 0, 11, 5, 15, 7, 14, 3, 4, 9, 13}
        Dim nx() As Integer = {1, 6, 10, 2, 12, 8, 0, 11, 5, 15, 7, 14, 3, 4, 9, 13}

        Dim gruppo As Integer
        ' The permutation is rotated by the input length modulo 16, so inputs of different lengths
        ' use the key bytes in a different order. Example: 20 characters give gruppo 4, so nx(0) =
        ' nxmin(4) = 12 and nx(1) = nxmin(5) = 8.
        gruppo = lunghezza Mod 16

        For i = 0 To 15
            nx(i) = nxmin((i + gruppo) Mod 16)
        Next

        Dim numeri(lunghezza) As Byte
        For i = 0 To lunghezza - 1
            numeri(i) = Asc(Mid(stringa, i + 1, 1))
        Next

        Dim result As String
        result = ""
        For i = 0 To lunghezza - 1
            ' The key index repeats every 16 characters, so character 16 uses the same key byte as
            ' character 0.
            numeri(i) = numeri(i) Xor km(nx(i Mod 16))
            result = result & Chr(numeri(i))
        Next

        Return result
    End Function
    ''' <summary>
    ''' Copies the current key and IV into the _Saved arrays. Array.Copy copies the live length into
    ''' fixed-size targets, so this expects the 16-byte key and 8-byte IV that defineKey produces
    ''' from ASCII input.
    ''' </summary>
    Public Sub saveKey()
        Array.Copy(_key1, _key1_Saved, _key1.Length)
        Array.Copy(_key2, _key2_Saved, _key2.Length)
    End Sub
    ''' <summary>
    ''' Copies the saved bytes back into the existing live arrays instead of replacing them,
    ''' restoring the values captured by the most recent saveKey.
    ''' </summary>
    Public Sub restoreKey()
        Array.Copy(_key1_Saved, _key1, _key1_Saved.Length)
        Array.Copy(_key2_Saved, _key2, _key2_Saved.Length)
    End Sub
    ''' <summary>
    ''' The key must be exactly 16 characters and the IV exactly 8. Any other length, including
    ''' Nothing (Len gives 0), falls back to the built-in constant for that part, and each part is
    ''' judged on its own. ASCII encoding turns non-ASCII characters into '?', so two different keys
    ''' can end up with the same bytes.
    ''' </summary>
    Public Sub defineKey(ByVal k1 As String, ByVal k2 As String)
        Dim ascii As New ASCIIEncoding
        If Len(k1) <> 16 Then
            'chiave di default
            _key1 = ascii.GetBytes("KEY1_PLACEHOLDER")
        Else
            _key1 = ascii.GetBytes(k1)
        End If
        If Len(k2) <> 8 Then
            'chiave di default
            _key2 = ascii.GetBytes("IV_PLHDR")
        Else
            _key2 = ascii.GetBytes(k2)
        End If
    End Sub
    ''' <summary>
    ''' RC2 generates a random key and IV, which are returned as uppercase hex at two characters per
    ''' byte. With the provider's default 128-bit key, that is 32 characters in k1 and 16 in k2. The
    ''' values are only handed back to the caller and are not installed in this instance. defineKey
    ''' accepts only 16 and 8 characters.
    ''' </summary>
    Public Sub generateKey(ByRef k1 As String, ByRef k2 As String)
        Dim rc2 As New RC2CryptoServiceProvider
        Dim key1() As Byte
        Dim key2() As Byte
        rc2.GenerateKey()
        rc2.GenerateIV()
        key1 = rc2.Key
        key2 = rc2.IV
        Dim p As Integer = 0
        Dim j As Integer = 0
        Dim temp() As Char
        ReDim temp(key1.Length * 2 - 1)
        Dim temp2() As Char
        Dim pezzo As Integer

        For j = 0 To key1.Length - 1
            ' Each byte is split into its high and low nibble. Hex gives one digit for 0 to 15,
            ' and assigning it to a Char keeps that digit. Example: byte 167 gives 167 \ 16 = 10,
            ' so "A", and 167 Mod 16 = 7, so "7", which yields "A7".
            pezzo = key1(j)
            temp(p) = Hex(pezzo \ 16)
            temp(p + 1) = Hex(pezzo Mod 16)
            p = p + 2
        Next

        p = 0
        ' p restarts at 0 because the IV goes into its own buffer of two characters per byte, 16
        ' for 8 bytes.
        ReDim temp2(key2.Length * 2 - 1)
        For j = 0 To key2.Length - 1
            pezzo = key2(j)
            temp2(p) = Hex(pezzo \ 16)
            temp2(p + 1) = Hex(pezzo Mod 16)
            p = p + 2
        Next
        k1 = New String(temp)
        k2 = New String(temp2)
    End Sub
    ''' <summary>
    ''' A fresh instance is built, so the constructor's built-in key and its no_encoding decision
    ''' apply, and any key set on another instance is ignored. The save and restore only touch that
    ''' throwaway instance.
    ''' </summary>
    Public Shared Function encode_string(ByVal inputString As String, Optional ByVal always_encode As Boolean = False) As String
        Dim tempSec As New ELBERIA.Security
        tempSec.saveKey()
        encode_string = tempSec.code(inputString, always_encode)
        tempSec.restoreKey()
    End Function
    ''' <summary>
    ''' The input is trimmed, encrypted with RC2 in the provider's default CBC mode with PKCS7
    ''' padding, and returned as uppercase hex. Padding always adds 1 to 8 bytes, so the output is a
    ''' multiple of 16 hex characters, which decode relies on. Five characters give 8 cipher bytes
    ''' (16 hex), and eight characters give 16 bytes (32 hex). Because the key and IV are fixed,
    ''' equal inputs always give equal outputs.
    ''' </summary>
    Public Function code(ByVal inputString As String, Optional ByVal always_encode As Boolean = False) As String
        ' When encoding is off, the input comes back exactly as given, without the trimming the
        ' encoded path applies.
        If no_encoding And Not always_encode Then Return inputString
        Dim stringa As String
        stringa = Trim(inputString)

        ' Blank or whitespace-only input, and Nothing (Trim returns "" for it), encodes to "".
        ' decode likewise returns "" for empty input.
        If stringa = "" Then Return ""

        Dim tempCrP As New RC2CryptoServiceProvider
        Dim encryptor As ICryptoTransform = tempCrP.CreateEncryptor(_key1, _key2)

        Dim encryptedStream As New MemoryStream

        Dim cryptoStream As New CryptoStream(encryptedStream, encryptor, CryptoStreamMode.Write)
        ' Each character becomes one byte through Asc, its value in the system ANSI code page.
        ' decode maps each byte back with Chr, so text survives the round trip only for characters
        ' that code page can represent.
        Dim plainText() As Byte = New Byte(stringa.Length - 1) {}
        For k As Integer = 0 To stringa.Length - 1
            plainText(k) = Asc(Mid(stringa, k + 1, 1))
        Next
        cryptoStream.Write(plainText, 0, plainText.Length)
        ' FlushFinalBlock writes the last padded block. Without it, the tail of the text would be
        ' missing from encryptedStream.
        cryptoStream.FlushFinalBlock()
        Dim cryptoBytes() As Byte = encryptedStream.ToArray
        Dim temp() As Char
        ReDim temp(cryptoBytes.Length * 2 - 1)
        Dim p As Integer = 0
        ' The same two-digits-per-byte nibble encoding as generateKey, so a 16-byte ciphertext
        ' becomes 32 characters.
        For j As Integer = 0 To cryptoBytes.Length - 1
            Dim pezzo As Integer = cryptoBytes(j)
            temp(p) = Hex(pezzo \ 16)
            temp(p + 1) = Hex(pezzo Mod 16)
            p = p + 2
        Next
        Return New String(temp)
    End Function
    ''' <summary>
    ''' Replaces one column of a row with its decoded value. Every exception is swallowed and the
    ''' row keeps its old value, including the one the DataRow indexer raises for a column the table
    ''' lacks. This lets the decodifica_ methods run on tables that hold only some of their listed
    ''' columns.
    ''' </summary>
    Public Sub decodeField(ByRef myRow As System.Data.DataRow, ByVal fieldName As String)
        Try
            myRow(fieldName) = decode(cstrx(myRow(fieldName)))
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The shared counterpart of encode_string. A new instance with the constructor's key and
    ''' no_encoding setting decodes the value.
    ''' </summary>
    Public Shared Function decode_string(ByVal encrypted As String, Optional ByVal always_decode As Boolean = False) As String
        Dim tempSec As New ELBERIA.Security
        tempSec.saveKey()
        decode_string = tempSec.decode(encrypted, always_decode)
        tempSec.restoreKey()
    End Function
    ''' <summary>
    ''' Reverses code. Input that cannot be ciphertext, or that fails to decrypt, is returned
    ''' unchanged, so values stored before encoding was used pass straight through. Ciphertext has a
    ''' length that is a multiple of 16 and contains only hex digits.
    ''' </summary>
    Public Function decode(ByVal encrypted As String, Optional ByVal always_decode As Boolean = False) As String
        If no_encoding And Not always_decode Then Return encrypted
        ' Both Nothing and "" come back as "", matching what code produces for blank input.
        If String.IsNullOrEmpty(encrypted) Then Return ""
        ' 88 Mod 16 = 8, so an 88-character Base64 SHA-512 hash is returned as it stands. The same
        ' holds for any other value whose length is not a multiple of 16.
        If (encrypted.Length Mod 16) <> 0 Then Return encrypted
        Try
            'verifica hex
            Dim hexCharacters As New List(Of Char) From {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}
            Dim inputChars As Char()
            ' Distinct reduces the check to one test per different character. Upper-casing lets
            ' lowercase hex digits through, and Uri.FromHex below accepts both cases.
            inputChars = encrypted.ToUpper().Distinct().ToArray()
            For Each temp As Char In inputChars
                If Not hexCharacters.Contains(temp) Then
                    Return encrypted
                End If
            Next

            Dim encryptedBytes() As Byte
            ' The length is a multiple of 16, so halving it is exact and the array holds one byte
            ' per pair of digits.
            ReDim encryptedBytes(Len(encrypted) / 2 - 1)
            Dim q As Integer
            q = 0
            ' Each pair of hex digits becomes one byte, high digit first: "A7" gives 10 * 16 + 7 =
            ' 167.
            For i As Integer = 0 To encrypted.Length - 2 Step 2
                Dim temp As Integer
                temp = Uri.FromHex(Mid(encrypted, i + 1, 1)) * 16
                temp = temp + Uri.FromHex(Mid(encrypted, i + 2, 1))
                encryptedBytes(q) = temp
                q = q + 1
            Next

            Dim rc2 As New RC2CryptoServiceProvider
            Dim decryptor As ICryptoTransform = rc2.CreateDecryptor(_key1, _key2)
            Dim msDecrypt As New MemoryStream(encryptedBytes)
            Dim csDecrypt As New CryptoStream(msDecrypt, decryptor, CryptoStreamMode.Read)
            ' The buffer is as long as the ciphertext. Stripping the padding makes the plaintext 1
            ' to 8 bytes shorter, so at least one trailing slot stays zero and the scan below
            ' always finds an end.
            Dim fromEncrypt(encryptedBytes.Length - 1) As Byte
            csDecrypt.Read(fromEncrypt, 0, fromEncrypt.Length)
            Dim quanto As Integer
            ' The first zero byte marks the end of the text, and quanto is stepped back to the
            ' last real character. Example: "ABCDE" is stored as 8 cipher bytes and decrypts into
            ' 5 bytes followed by zeros. The zero at index 5 sets quanto to 4, and temp2 gets 5
            ' characters. A zero byte inside the text would cut it at that point.
            For quanto = 0 To fromEncrypt.Length - 1
                If fromEncrypt(quanto) = 0 Then
                    quanto = quanto - 1
                    Exit For
                End If
            Next
            Dim temp2(quanto) As Char
            For l As Integer = 0 To quanto
                temp2(l) = Chr(fromEncrypt(l))
            Next
            ' The Trim matches the trimming code applies before encryption.
            Return Trim(New String(temp2))
        Catch ex As Exception
            'NON era criptato, restituisco il testo in ingresso
            Return encrypted
        End Try
    End Function
    ''' <summary>
    ''' Every listed column of every row in the first table is encoded in place with code. The
    ''' column names must match those listed in decodifica_assistiti for the values to be restored.
    ''' There is no Try here, so a missing column raises from the DataRow indexer and leaves earlier
    ''' rows and columns already encoded. Running this twice encodes values twice, and a single
    ''' decode pass then still leaves ciphertext.
    ''' </summary>
    Public Sub codifica_assistiti(ByRef myDS As DataSet)
        Dim encrypted As String
        Dim i, howmany As Integer
        ' Only Tables(0) is processed, and any other table in the DataSet is left as it is.
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Stato Civile
                encrypted = code(cstrx(.Item("stato_civile")))
                .Item("stato_civile") = encrypted
                'Codice Fiscale
                encrypted = code(cstrx(.Item("codice_fiscale")))
                .Item("codice_fiscale") = encrypted
                'NUMERO di Libretto
                encrypted = code(cstrx(.Item("numero_libretto")))
                .Item("numero_libretto") = encrypted
                'Luogo di nascita
                encrypted = code(cstrx(.Item("nascita_luogo")))
                .Item("nascita_luogo") = encrypted
                encrypted = code(cstrx(.Item("nascita_luogo_codice")))
                .Item("nascita_luogo_codice") = encrypted
                encrypted = code(cstrx(.Item("nascita_luogo_ISTAT")))
                .Item("nascita_luogo_ISTAT") = encrypted

                'Provincia di nascita
                encrypted = code(cstrx(.Item("nascita_provincia")))
                .Item("nascita_provincia") = encrypted
                'Nazionalitá
                encrypted = code(cstrx(.Item("nazionalita")))
                .Item("nazionalita") = encrypted
                encrypted = code(cstrx(.Item("nazionalita_codice")))
                .Item("nazionalita_codice") = encrypted
                'Comune di Residenza
                encrypted = code(cstrx(.Item("residenza_indirizzo")))
                .Item("residenza_indirizzo") = encrypted
                encrypted = code(cstrx(.Item("residenza_indirizzo_civico")))
                .Item("residenza_indirizzo_civico") = encrypted
                encrypted = code(cstrx(.Item("residenza_comune")))
                .Item("residenza_comune") = encrypted
                encrypted = code(cstrx(.Item("residenza_comune_codice")))
                .Item("residenza_comune_codice") = encrypted
                encrypted = code(cstrx(.Item("residenza_comune_ISTAT")))
                .Item("residenza_comune_ISTAT") = encrypted
                encrypted = code(cstrx(.Item("residenza_cap")))
                .Item("residenza_cap") = encrypted
                encrypted = code(cstrx(.Item("residenza_provincia")))
                .Item("residenza_provincia") = encrypted
                encrypted = code(cstrx(.Item("residenza_telefono")))
                .Item("residenza_telefono") = encrypted
                'Comune di Domicilio
                encrypted = code(cstrx(.Item("domicilio_indirizzo")))
                .Item("domicilio_indirizzo") = encrypted
                encrypted = code(cstrx(.Item("domicilio_indirizzo_civico")))
                .Item("domicilio_indirizzo_civico") = encrypted
                encrypted = code(cstrx(.Item("domicilio_comune")))
                .Item("domicilio_comune") = encrypted
                encrypted = code(cstrx(.Item("domicilio_comune_codice")))
                .Item("domicilio_comune_codice") = encrypted
                encrypted = code(cstrx(.Item("domicilio_comune_ISTAT")))
                .Item("domicilio_comune_ISTAT") = encrypted
                encrypted = code(cstrx(.Item("domicilio_cap")))
                .Item("domicilio_cap") = encrypted
                encrypted = code(cstrx(.Item("domicilio_provincia")))
                .Item("domicilio_provincia") = encrypted
                encrypted = code(cstrx(.Item("domicilio_telefono")))
                .Item("domicilio_telefono") = encrypted
                'Referente
                encrypted = code(cstrx(.Item("referente")))
                .Item("referente") = encrypted
                encrypted = code(cstrx(.Item("referente_telefono")))
                .Item("referente_telefono") = encrypted
                encrypted = code(cstrx(.Item("referente_cellulare")))
                .Item("referente_cellulare") = encrypted
                encrypted = code(cstrx(.Item("referente_email")))
                .Item("referente_email") = encrypted
                encrypted = code(cstrx(.Item("referente_via")))
                .Item("referente_via") = encrypted
                encrypted = code(cstrx(.Item("referente_comune")))
                .Item("referente_comune") = encrypted
                encrypted = code(cstrx(.Item("referente_provincia")))
                .Item("referente_provincia") = encrypted
                'Organizzazione
                encrypted = code(cstrx(.Item("organizz")))
                .Item("organizz") = encrypted
                encrypted = code(cstrx(.Item("organizz_telefono")))
                .Item("organizz_telefono") = encrypted
                encrypted = code(cstrx(.Item("organizz_cellulare")))
                .Item("organizz_cellulare") = encrypted
                encrypted = code(cstrx(.Item("organizz_email")))
                .Item("organizz_email") = encrypted
                encrypted = code(cstrx(.Item("organizz_via")))
                .Item("organizz_via") = encrypted
                encrypted = code(cstrx(.Item("organizz_comune")))
                .Item("organizz_comune") = encrypted
                encrypted = code(cstrx(.Item("organizz_provincia")))
                .Item("organizz_provincia") = encrypted
                'Motivazione Revoca
                encrypted = code(cstrx(.Item("revoca_causa")))
                .Item("revoca_causa") = encrypted
                'ASL appartenenza
                encrypted = code(cstrx(.Item("asl_appartenenza")))
                .Item("asl_appartenenza") = encrypted
                'ASL di assistenza
                encrypted = code(cstrx(.Item("asl_assistenza")))
                .Item("asl_assistenza") = encrypted
                'Parametro 1
                encrypted = code(cstrx(.Item("parametro1")))
                .Item("parametro1") = encrypted
                encrypted = code(cstrx(.Item("parametro2")))
                .Item("parametro2") = encrypted
                encrypted = code(cstrx(.Item("parametro3")))
                .Item("parametro3") = encrypted
                encrypted = code(cstrx(.Item("parametro4")))
                .Item("parametro4") = encrypted
                encrypted = code(cstrx(.Item("parametro5")))
                .Item("parametro5") = encrypted
                encrypted = code(cstrx(.Item("id_straniero")))
                .Item("id_straniero") = encrypted
                encrypted = code(cstrx(.Item("id_ue")))
                .Item("id_ue") = encrypted
                encrypted = code(cstrx(.Item("assicurazione_estero")))
                .Item("assicurazione_estero") = encrypted
                encrypted = code(cstrx(.Item("tessera_europea")))
                .Item("tessera_europea") = encrypted
                encrypted = code(cstrx(.Item("email")))
                .Item("email") = encrypted
                encrypted = code(cstrx(.Item("cellulare")))
                .Item("cellulare") = encrypted
                encrypted = code(cstrx(.Item("medico_curante")))
                .Item("medico_curante") = encrypted

                encrypted = code(cstrx(.Item("numero_consenso_sole")))
                .Item("numero_consenso_sole") = encrypted
            End With
        Next
    End Sub
    ''' <summary>
    ''' With subset True, six columns are decoded: residence municipality, address, house number and
    ''' phone, the ASL of membership, and codice_fiscale. All other columns stay as ciphertext. With
    ''' subset False, every column that codifica_assistiti encodes is decoded. decodeField skips
    ''' missing columns silently in both cases.
    ''' </summary>
    Public Sub decodifica_assistiti(ByRef myDS As DataSet, Optional ByVal subset As Boolean = False)
        Dim howmany, c As Integer
        howmany = myDS.Tables(0).Rows.Count
        For c = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(c), "residenza_comune")
                decodeField(.Rows(c), "residenza_indirizzo")
                decodeField(.Rows(c), "residenza_indirizzo_civico")
                decodeField(.Rows(c), "residenza_telefono")
                decodeField(.Rows(c), "asl_appartenenza")
                decodeField(.Rows(c), "codice_fiscale")
                ' The columns below are decoded only for a full load. The six above are decoded in
                ' every mode.
                If Not subset Then
                    decodeField(.Rows(c), "stato_civile")
                    decodeField(.Rows(c), "numero_libretto")
                    decodeField(.Rows(c), "nascita_luogo")
                    decodeField(.Rows(c), "nascita_luogo_codice")
                    decodeField(.Rows(c), "nascita_luogo_ISTAT")
                    decodeField(.Rows(c), "nascita_provincia")
                    decodeField(.Rows(c), "nazionalita")
                    decodeField(.Rows(c), "nazionalita_codice")
                    decodeField(.Rows(c), "residenza_comune_codice")
                    decodeField(.Rows(c), "residenza_comune_ISTAT")
                    decodeField(.Rows(c), "residenza_cap")
                    decodeField(.Rows(c), "residenza_provincia")

                    decodeField(.Rows(c), "domicilio_indirizzo")
                    decodeField(.Rows(c), "domicilio_indirizzo_civico")
                    decodeField(.Rows(c), "domicilio_comune")
                    decodeField(.Rows(c), "domicilio_comune_codice")
                    decodeField(.Rows(c), "domicilio_comune_ISTAT")
                    decodeField(.Rows(c), "domicilio_cap")
                    decodeField(.Rows(c), "domicilio_provincia")
                    decodeField(.Rows(c), "domicilio_telefono")
                    decodeField(.Rows(c), "referente")
                    decodeField(.Rows(c), "referente_telefono")
                    decodeField(.Rows(c), "referente_cellulare")
                    decodeField(.Rows(c), "referente_email")
                    decodeField(.Rows(c), "referente_via")
                    decodeField(.Rows(c), "referente_comune")
                    decodeField(.Rows(c), "referente_provincia")
                    decodeField(.Rows(c), "organizz")
                    decodeField(.Rows(c), "organizz_telefono")
                    decodeField(.Rows(c), "organizz_cellulare")
                    decodeField(.Rows(c), "organizz_email")
                    decodeField(.Rows(c), "organizz_via")
                    decodeField(.Rows(c), "organizz_comune")
                    decodeField(.Rows(c), "organizz_provincia")
                    decodeField(.Rows(c), "revoca_causa")

                    decodeField(.Rows(c), "asl_assistenza")
                    decodeField(.Rows(c), "parametro1")
                    decodeField(.Rows(c), "parametro2")
                    decodeField(.Rows(c), "parametro3")
                    decodeField(.Rows(c), "parametro4")
                    decodeField(.Rows(c), "parametro5")
                    decodeField(.Rows(c), "id_straniero")
                    decodeField(.Rows(c), "id_ue")
                    decodeField(.Rows(c), "assicurazione_estero")
                    decodeField(.Rows(c), "tessera_europea")
                    decodeField(.Rows(c), "email")
                    decodeField(.Rows(c), "cellulare")
                    decodeField(.Rows(c), "medico_curante")
                    decodeField(.Rows(c), "numero_consenso_sole")

                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the history, habit and measurement columns of the first table. Numeric-looking
    ''' values such as peso, altezza, bmi or mmse also become hex text, so these columns must accept
    ''' strings. Any non-blank value grows to at least 16 characters.
    ''' </summary>
    Public Sub codifica_anamnesi(ByRef myDS As DataSet)
        Dim encrypted As String
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Anamnesi fisiologica
                encrypted = code(cstrx(.Item("anamnesi_fisiologica")))
                .Item("anamnesi_fisiologica") = encrypted
                'Anamnesi patologica
                encrypted = code(cstrx(.Item("anamnesi_patologica")))
                .Item("anamnesi_patologica") = encrypted
                'INTERVENTI Chirurgici
                encrypted = code(cstrx(.Item("interventi_chirurgici")))
                .Item("interventi_chirurgici") = encrypted
                'ALLERGIE
                encrypted = code(cstrx(.Item("allergie")))
                .Item("allergie") = encrypted
                'impianti
                encrypted = code(cstrx(.Item("codice_impianto")))
                .Item("codice_impianto") = encrypted
                encrypted = code(cstrx(.Item("impianto")))
                .Item("impianto") = encrypted
                'organi mancanti
                encrypted = code(cstrx(.Item("organo_mancante")))
                .Item("organo_mancante") = encrypted
                'Trasfusioni
                encrypted = code(cstrx(.Item("codice_trasfusione")))
                .Item("codice_trasfusione") = encrypted
                encrypted = code(cstrx(.Item("trasfusione")))
                .Item("trasfusione") = encrypted
                'Peso
                encrypted = code(cstrx(.Item("peso")))
                .Item("peso") = encrypted
                'Altezza
                encrypted = code(cstrx(.Item("altezza")))
                .Item("altezza") = encrypted
                'Prescrizione oculistica
                encrypted = code(cstrx(.Item("prescrizione_oculistica")))
                .Item("prescrizione_oculistica") = encrypted
                'ISTAT
                encrypted = code(cstrx(.Item("codice_istat")))
                .Item("codice_istat") = encrypted
                'PROFESSIONE
                encrypted = code(cstrx(.Item("professione")))
                .Item("professione") = encrypted
                'ALCOOL Inizio
                encrypted = code(cstrx(.Item("alcool_inizio")))
                .Item("alcool_inizio") = encrypted
                'Alcool Fine
                encrypted = code(cstrx(.Item("alcool_fine")))
                .Item("alcool_fine") = encrypted
                'Altra Abitudine Voluttuaria
                encrypted = code(cstrx(.Item("altra_abitudine_voluttuaria")))
                .Item("altra_abitudine_voluttuaria") = encrypted
                encrypted = code(cstrx(.Item("rcv")))
                .Item("rcv") = encrypted
                encrypted = code(cstrx(.Item("bmi")))
                .Item("bmi") = encrypted
                encrypted = code(cstrx(.Item("circonferenza_vita")))
                .Item("circonferenza_vita") = encrypted
                encrypted = code(cstrx(.Item("adl")))
                .Item("adl") = encrypted
                encrypted = code(cstrx(.Item("mmse")))
                .Item("mmse") = encrypted
                encrypted = code(cstrx(.Item("capacita_motoria_codice")))
                .Item("capacita_motoria_codice") = encrypted
                encrypted = code(cstrx(.Item("protesi_note")))
                .Item("protesi_note") = encrypted
                encrypted = code(cstrx(.Item("livello_istruzione")))
                .Item("livello_istruzione") = encrypted

            End With
        Next
    End Sub
    ''' <summary>
    ''' Runs the whole decoding pass over every row twice, once for each value of c. A value that
    ''' still looks like ciphertext after the first pass, such as one encoded twice, is decoded
    ''' again. Plain text left by the first pass normally fails decode's length or hex test and
    ''' stays as it is.
    ''' </summary>
    Public Sub decodifica_anamnesi(ByRef myDS As DataSet)
        Dim c, i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count

        ' The counter c is not used inside the loop. It only makes the inner pass run twice.
        For c = 0 To 1
            For i = 0 To howmany - 1
                With myDS.Tables(0)
                    decodeField(.Rows(i), "anamnesi_fisiologica")
                    decodeField(.Rows(i), "anamnesi_patologica")
                    decodeField(.Rows(i), "interventi_chirurgici")
                    decodeField(.Rows(i), "allergie")
                    decodeField(.Rows(i), "codice_impianto")
                    decodeField(.Rows(i), "impianto")
                    decodeField(.Rows(i), "organo_mancante")
                    decodeField(.Rows(i), "codice_trasfusione")
                    decodeField(.Rows(i), "trasfusione")
                    decodeField(.Rows(i), "peso")
                    decodeField(.Rows(i), "altezza")

                    decodeField(.Rows(i), "prescrizione_oculistica")
                    decodeField(.Rows(i), "codice_istat")
                    decodeField(.Rows(i), "professione")
                    decodeField(.Rows(i), "alcool_inizio")
                    decodeField(.Rows(i), "alcool_fine")
                    decodeField(.Rows(i), "altra_abitudine_voluttuaria")
                    decodeField(.Rows(i), "rcv")
                    decodeField(.Rows(i), "bmi")
                    decodeField(.Rows(i), "circonferenza_vita")
                    decodeField(.Rows(i), "adl")
                    decodeField(.Rows(i), "mmse")
                    decodeField(.Rows(i), "capacita_motoria_codice")
                    decodeField(.Rows(i), "protesi_note")
                    decodeField(.Rows(i), "livello_istruzione")

                End With
            Next
        Next
    End Sub
    ''' <summary>
    ''' Only the RTF document column is encoded. A long document is encrypted as a single value, so
    ''' its stored hex form is about twice its length.
    ''' </summary>
    Public Sub codifica_diario(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Documento_RTF
                .Item("documento_rtf") = code(cstrx(.Item("documento_rtf")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Only documento_xml is encoded. A 1000-character document is padded to 1008 bytes and stored
    ''' as 2016 hex characters.
    ''' </summary>
    Public Sub codifica_terapie(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Documento_XML
                .Item("documento_xml") = code(cstrx(.Item("documento_xml")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Both document columns, RTF and XML, are encoded. decodifica_diabete restores the same pair.
    ''' </summary>
    Public Sub codifica_diabete(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("documento_rtf") = code(cstrx(.Item("documento_rtf")))
                .Item("documento_xml") = code(cstrx(.Item("documento_xml")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the appointment text and its note. decodifica_agenda decodes the same two columns.
    ''' </summary>
    Public Sub codifica_agenda(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'appuntamento
                .Item("appuntamento") = code(cstrx(.Item("appuntamento")))
                .Item("note") = code(cstrx(.Item("note")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' The same single RTF column as codifica_diario, applied to this dataset's rows.
    ''' </summary>
    Public Sub codifica_attivita(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Documento_RTF
                .Item("documento_rtf") = code(cstrx(.Item("documento_rtf")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Only nota is encoded. decodifica_annotazioni mirrors it.
    ''' </summary>
    Public Sub codifica_annotazioni(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Nota
                .Item("nota") = code(cstrx(.Item("nota")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes all eighteen contact columns. decodifica_rubrica with subset True restores only five
    ''' of them.
    ''' </summary>
    Public Sub codifica_rubrica(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        Dim encrypted As String
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                encrypted = code(cstrx(.Item("posizione")))
                .Item("posizione") = encrypted
                encrypted = code(cstrx(.Item("societa")))
                .Item("societa") = encrypted
                'Indirizzo domicilio
                encrypted = code(cstrx(.Item("abitazione_indirizzo")))
                .Item("abitazione_indirizzo") = encrypted
                encrypted = code(cstrx(.Item("abitazione_posta_elettronica")))
                .Item("abitazione_posta_elettronica") = encrypted
                encrypted = code(cstrx(.Item("abitazione_comune")))
                .Item("abitazione_comune") = encrypted
                encrypted = code(cstrx(.Item("abitazione_cap")))
                .Item("abitazione_cap") = encrypted
                encrypted = code(cstrx(.Item("abitazione_provincia")))
                .Item("abitazione_provincia") = encrypted
                'Indirizzo Studio
                encrypted = code(cstrx(.Item("ufficio_indirizzo")))
                .Item("ufficio_indirizzo") = encrypted
                encrypted = code(cstrx(.Item("ufficio_posta_elettronica")))
                .Item("ufficio_posta_elettronica") = encrypted
                encrypted = code(cstrx(.Item("ufficio_comune")))
                .Item("ufficio_comune") = encrypted
                encrypted = code(cstrx(.Item("ufficio_cap")))
                .Item("ufficio_cap") = encrypted
                encrypted = code(cstrx(.Item("ufficio_provincia")))
                .Item("ufficio_provincia") = encrypted
                'Telefono e Fax
                encrypted = code(cstrx(.Item("telefono_abitazione")))
                .Item("telefono_abitazione") = encrypted
                encrypted = code(cstrx(.Item("telefono_cellulare")))
                .Item("telefono_cellulare") = encrypted
                encrypted = code(cstrx(.Item("telefono_fax")))
                .Item("telefono_fax") = encrypted
                encrypted = code(cstrx(.Item("telefono_ufficio")))
                .Item("telefono_ufficio") = encrypted
                'Web Page
                encrypted = code(cstrx(.Item("indirizzo_web")))
                .Item("indirizzo_web") = encrypted
                encrypted = code(cstrx(.Item("note")))
                .Item("note") = encrypted
            End With
        Next
    End Sub
    ''' <summary>
    ''' Decodes the RTF column written by codifica_diario. Rows saved while encoding was off come
    ''' back unchanged, because decode leaves text that is not hex alone.
    ''' </summary>
    Public Sub decodifica_diario(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "documento_rtf")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_terapie, restoring the XML document column.
    ''' </summary>
    Public Sub decodifica_terapie(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "documento_xml")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the RTF and XML columns encoded by codifica_diabete.
    ''' </summary>
    Public Sub decodifica_diabete(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "documento_rtf")
                decodeField(.Rows(i), "documento_xml")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores appuntamento and note as encoded by codifica_agenda.
    ''' </summary>
    Public Sub decodifica_agenda(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "appuntamento")
                decodeField(.Rows(i), "note")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_attivita for the RTF document column.
    ''' </summary>
    Public Sub decodifica_attivita(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "documento_rtf")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_annotazioni for the nota column.
    ''' </summary>
    Public Sub decodifica_annotazioni(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "nota")
            End With
        Next
    End Sub
    ''' <summary>
    ''' With subset True, only societa, the home, mobile and office phones, and note are decoded.
    ''' The other thirteen columns from codifica_rubrica stay as ciphertext. With subset False, all
    ''' eighteen are decoded.
    ''' </summary>
    Public Sub decodifica_rubrica(ByRef myDS As DataSet, Optional ByVal subset As Boolean = False)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "societa")
                decodeField(.Rows(i), "telefono_abitazione")
                decodeField(.Rows(i), "telefono_cellulare")
                decodeField(.Rows(i), "telefono_ufficio")
                decodeField(.Rows(i), "note")
                ' The columns below are decoded only for a full load. The five above are decoded
                ' in every mode.
                If Not subset Then
                    decodeField(.Rows(i), "posizione")

                    decodeField(.Rows(i), "abitazione_indirizzo")
                    decodeField(.Rows(i), "abitazione_posta_elettronica")
                    decodeField(.Rows(i), "abitazione_comune")
                    decodeField(.Rows(i), "abitazione_cap")
                    decodeField(.Rows(i), "abitazione_provincia")
                    decodeField(.Rows(i), "ufficio_indirizzo")
                    decodeField(.Rows(i), "ufficio_posta_elettronica")
                    decodeField(.Rows(i), "ufficio_comune")
                    decodeField(.Rows(i), "ufficio_cap")
                    decodeField(.Rows(i), "ufficio_provincia")

                    decodeField(.Rows(i), "telefono_fax")
                    decodeField(.Rows(i), "indirizzo_web")
                End If
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the certificate name and its RTF body.
    ''' </summary>
    Public Sub codifica_certificati(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Nome
                .Item("nome") = code(cstrx(.Item("nome")))
                'Documento_RTF
                .Item("documento_rtf") = code(cstrx(.Item("documento_rtf")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores nome and documento_rtf encoded by codifica_certificati.
    ''' </summary>
    Public Sub decodifica_certificati(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "nome")

                decodeField(.Rows(i), "documento_rtf")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes nine columns: the four exemption columns, the ICD code, the prescription note, the
    ''' diagnostic question, and the two oscuramentoDatiMotivo columns.
    ''' </summary>
    Public Sub codifica_esami(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("esenzione_numero") = code(cstrx(.Item("esenzione_numero")))
                .Item("esenzione_patologia") = code(cstrx(.Item("esenzione_patologia")))
                .Item("esenzione_reddito") = code(cstrx(.Item("esenzione_reddito")))
                .Item("esenzione_invalidita") = code(cstrx(.Item("esenzione_invalidita")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
                .Item("nota_prescrizione") = code(cstrx(.Item("nota_prescrizione")))
                .Item("quesito_diagnostico") = code(cstrx(.Item("quesito_diagnostico")))
                .Item("oscuramentoDatiMotivo") = code(cstrx(.Item("oscuramentoDatiMotivo")))
                .Item("oscuramentoDatiMotivoCodice") = code(cstrx(.Item("oscuramentoDatiMotivoCodice")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Decodes the same nine columns that codifica_esami encodes.
    ''' </summary>
    Public Sub decodifica_esami(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "esenzione_numero")
                decodeField(.Rows(i), "esenzione_patologia")
                decodeField(.Rows(i), "esenzione_reddito")
                decodeField(.Rows(i), "esenzione_invalidita")
                decodeField(.Rows(i), "codice_icd")

                decodeField(.Rows(i), "nota_prescrizione")
                decodeField(.Rows(i), "quesito_diagnostico")
                decodeField(.Rows(i), "oscuramentoDatiMotivo")
                decodeField(.Rows(i), "oscuramentoDatiMotivoCodice")
            End With
        Next
    End Sub

    ''' <summary>
    ''' Encodes the four detail columns: the two exam codes, the name and the exam note.
    ''' </summary>
    Public Sub codifica_esami_dettaglio(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("codice_dm96") = code(cstrx(.Item("codice_dm96")))
                .Item("codice_reg") = code(cstrx(.Item("codice_reg")))
                .Item("nome") = code(cstrx(.Item("nome")))
                .Item("nota_esame") = code(cstrx(.Item("nota_esame")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the four detail columns written by codifica_esami_dettaglio.
    ''' </summary>
    Public Sub decodifica_esami_dettaglio(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "codice_dm96")
                decodeField(.Rows(i), "codice_reg")
                decodeField(.Rows(i), "nome")
                decodeField(.Rows(i), "nota_esame")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the four detail columns plus nota_esito and codice_icd, six in all.
    ''' </summary>
    Public Sub codifica_esami_esiti(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("codice_dm96") = code(cstrx(.Item("codice_dm96")))
                .Item("codice_reg") = code(cstrx(.Item("codice_reg")))
                .Item("nome") = code(cstrx(.Item("nome")))
                .Item("nota_esame") = code(cstrx(.Item("nota_esame")))
                .Item("nota_esito") = code(cstrx(.Item("nota_esito")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
            End With
        Next
    End Sub

    ''' <summary>
    ''' Only the testo column is encoded.
    ''' </summary>
    Public Sub codifica_testi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("testo") = code(cstrx(.Item("testo")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the six columns encoded by codifica_esami_esiti.
    ''' </summary>
    Public Sub decodifica_esami_esiti(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "codice_dm96")
                decodeField(.Rows(i), "codice_reg")
                decodeField(.Rows(i), "nome")
                decodeField(.Rows(i), "nota_esame")
                decodeField(.Rows(i), "nota_esito")
                decodeField(.Rows(i), "codice_icd")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_testi.
    ''' </summary>
    Public Sub decodifica_testi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "testo")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes eleven columns of the temporary exam rows. decodifica_esami_temp lists the same
    ''' eleven in a different order, which does not matter because each column is handled on its
    ''' own.
    ''' </summary>
    Public Sub codifica_esami_temp(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("codice_dm96") = code(cstrx(.Item("codice_dm96")))
                .Item("codice_reg") = code(cstrx(.Item("codice_reg")))
                .Item("nome") = code(cstrx(.Item("nome")))
                .Item("esenzione_patologia") = code(cstrx(.Item("esenzione_patologia")))
                .Item("esenzione_reddito") = code(cstrx(.Item("esenzione_reddito")))
                .Item("esenzione_invalidita") = code(cstrx(.Item("esenzione_invalidita")))
                .Item("caselle_a_disposizione_regione") = code(cstrx(.Item("caselle_a_disposizione_regione")))
                .Item("nota_esame") = code(cstrx(.Item("nota_esame")))
                .Item("nota_prescrizione") = code(cstrx(.Item("nota_prescrizione")))
                .Item("quesito_diagnostico") = code(cstrx(.Item("quesito_diagnostico")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes only the prescription note and the diagnostic question. The _alt variant works on
    ''' the same two columns.
    ''' </summary>
    Public Sub codifica_esami_temp_config_lab(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("nota_prescrizione") = code(cstrx(.Item("nota_prescrizione")))
                .Item("quesito_diagnostico") = code(cstrx(.Item("quesito_diagnostico")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Same two columns as codifica_esami_temp_config_lab, for the alternative configuration
    ''' dataset.
    ''' </summary>
    Public Sub codifica_esami_temp_config_alt(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("nota_prescrizione") = code(cstrx(.Item("nota_prescrizione")))
                .Item("quesito_diagnostico") = code(cstrx(.Item("quesito_diagnostico")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes surname, name, codice_fiscale and grado for each family member row.
    ''' </summary>
    Public Sub codifica_famiglia(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("cognome") = code(cstrx(.Item("cognome")))
                .Item("nome") = code(cstrx(.Item("nome")))
                .Item("codice_fiscale") = code(cstrx(.Item("codice_fiscale")))
                .Item("grado") = code(cstrx(.Item("grado")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' The path columns are encoded too, so a stored path must be decoded before it can be used to
    ''' open a file.
    ''' </summary>
    Public Sub codifica_allegati(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("oggetto") = code(cstrx(.Item("oggetto")))
                .Item("path_name") = code(cstrx(.Item("path_name")))
                .Item("original_path_name") = code(cstrx(.Item("original_path_name")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores oggetto and both path columns encoded by codifica_allegati.
    ''' </summary>
    Public Sub decodifica_allegati(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "oggetto")
                decodeField(.Rows(i), "path_name")
                decodeField(.Rows(i), "original_path_name")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the four columns encoded by codifica_famiglia.
    ''' </summary>
    Public Sub decodifica_famiglia(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "cognome")
                decodeField(.Rows(i), "nome")
                decodeField(.Rows(i), "codice_fiscale")
                decodeField(.Rows(i), "grado")


            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_esami_temp_config_lab for the note and question columns.
    ''' </summary>
    Public Sub decodifica_esami_temp_config_lab(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "nota_prescrizione")
                decodeField(.Rows(i), "quesito_diagnostico")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_esami_temp_config_alt for the same two columns.
    ''' </summary>
    Public Sub decodifica_esami_temp_config_alt(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "nota_prescrizione")
                decodeField(.Rows(i), "quesito_diagnostico")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the eleven columns encoded by codifica_esami_temp, including
    ''' caselle_a_disposizione_regione, which is listed last here.
    ''' </summary>
    Public Sub decodifica_esami_temp(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "codice_dm96")
                decodeField(.Rows(i), "codice_reg")
                decodeField(.Rows(i), "nome")
                decodeField(.Rows(i), "esenzione_patologia")
                decodeField(.Rows(i), "esenzione_reddito")
                decodeField(.Rows(i), "esenzione_invalidita")
                decodeField(.Rows(i), "nota_esame")
                decodeField(.Rows(i), "nota_prescrizione")
                decodeField(.Rows(i), "quesito_diagnostico")
                decodeField(.Rows(i), "codice_icd")
                decodeField(.Rows(i), "caselle_a_disposizione_regione")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes ten columns, covering the service, its reason, and the patient's identity and
    ''' address.
    ''' </summary>
    Public Sub codifica_prestazioni_extra(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("prestazione") = code(cstrx(.Item("prestazione")))
                .Item("motivo") = code(cstrx(.Item("motivo")))
                .Item("assistito") = code(cstrx(.Item("assistito")))
                .Item("assistito_nome") = code(cstrx(.Item("assistito_nome")))
                .Item("indirizzo") = code(cstrx(.Item("indirizzo")))
                .Item("comune") = code(cstrx(.Item("comune")))
                .Item("cap") = code(cstrx(.Item("cap")))
                .Item("provincia") = code(cstrx(.Item("provincia")))
                .Item("codice_fiscale") = code(cstrx(.Item("codice_fiscale")))
                .Item("numero_libretto") = code(cstrx(.Item("numero_libretto")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the ten columns encoded by codifica_prestazioni_extra.
    ''' </summary>
    Public Sub decodifica_prestazioni_extra(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "prestazione")
                decodeField(.Rows(i), "motivo")
                decodeField(.Rows(i), "assistito")
                decodeField(.Rows(i), "assistito_nome")
                decodeField(.Rows(i), "indirizzo")
                decodeField(.Rows(i), "comune")
                decodeField(.Rows(i), "cap")
                decodeField(.Rows(i), "provincia")
                decodeField(.Rows(i), "codice_fiscale")
                decodeField(.Rows(i), "numero_libretto")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes descrizione and nota_cuf.
    ''' </summary>
    Public Sub codifica_note_cuf(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("descrizione") = code(cstrx(.Item("descrizione")))
                .Item("nota_cuf") = code(cstrx(.Item("nota_cuf")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_note_cuf.
    ''' </summary>
    Public Sub decodifica_note_cuf(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "descrizione")
                decodeField(.Rows(i), "nota_cuf")


            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes six columns: description, dosage, and both product and active-ingredient codes and
    ''' names.
    ''' </summary>
    Public Sub codifica_piano_terapeutico(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("descrizione") = code(cstrx(.Item("descrizione")))
                .Item("dosaggio") = code(cstrx(.Item("dosaggio")))
                .Item("codice_prodotto") = code(cstrx(.Item("codice_prodotto")))
                .Item("codice_principio_attivo") = code(cstrx(.Item("codice_principio_attivo")))
                .Item("prodotto") = code(cstrx(.Item("prodotto")))
                .Item("principio_attivo") = code(cstrx(.Item("principio_attivo")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the six columns encoded by codifica_piano_terapeutico.
    ''' </summary>
    Public Sub decodifica_piano_terapeutico(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "descrizione")
                decodeField(.Rows(i), "dosaggio")
                decodeField(.Rows(i), "codice_prodotto")
                decodeField(.Rows(i), "codice_principio_attivo")
                decodeField(.Rows(i), "prodotto")
                decodeField(.Rows(i), "principio_attivo")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes seven exemption columns. decodifica_esenzioni undoes these only when alternateSet is
    ''' False.
    ''' </summary>
    Public Sub codifica_esenzioni(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("esenzione") = code(cstrx(.Item("esenzione")))
                .Item("codice_ssn") = code(cstrx(.Item("codice_ssn")))
                .Item("numero") = code(cstrx(.Item("numero")))
                .Item("codice_seltaren") = code(cstrx(.Item("codice_seltaren")))
                .Item("nota_cuf") = code(cstrx(.Item("nota_cuf")))
                .Item("stampa_farmaci") = code(cstrx(.Item("stampa_farmaci")))
                .Item("stampa_esami") = code(cstrx(.Item("stampa_esami")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' With alternateSet True, descrizione and codice are decoded in place of esenzione, codice_ssn
    ''' and nota_cuf. numero, codice_seltaren and the two print columns are decoded in both cases. A
    ''' table lacking either set is still handled, because decodeField skips absent columns.
    ''' </summary>
    Public Sub decodifica_esenzioni(ByRef myDS As DataSet, Optional alternateSet As Boolean = False)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                If alternateSet = True Then
                    decodeField(.Rows(i), "descrizione")
                    decodeField(.Rows(i), "codice")
                Else
                    decodeField(.Rows(i), "esenzione")
                    decodeField(.Rows(i), "codice_ssn")
                    decodeField(.Rows(i), "nota_cuf")
                End If
                decodeField(.Rows(i), "numero")
                decodeField(.Rows(i), "codice_seltaren")
                decodeField(.Rows(i), "stampa_farmaci")
                decodeField(.Rows(i), "stampa_esami")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes both the XML and the RTF document columns.
    ''' </summary>
    Public Sub codifica_geriatrica(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Documento_XML
                .Item("documento_xml") = code(cstrx(.Item("documento_xml")))
                .Item("documento_rtf") = code(cstrx(.Item("documento_rtf")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the two document columns encoded by codifica_geriatrica.
    ''' </summary>
    Public Sub decodifica_geriatrica(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "documento_xml")
                decodeField(.Rows(i), "documento_rtf")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes eight immunisation columns, covering the category, state, indicator, note and
    ''' multipla.
    ''' </summary>
    Public Sub codifica_immunizzazioni(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("codice_categoria") = code(cstrx(.Item("codice_categoria")))
                .Item("categoria") = code(cstrx(.Item("categoria")))
                .Item("codice_stato") = code(cstrx(.Item("codice_stato")))
                .Item("stato") = code(cstrx(.Item("stato")))
                .Item("indicatore") = code(cstrx(.Item("indicatore")))
                .Item("codice_indicatore") = code(cstrx(.Item("codice_indicatore")))
                .Item("note") = code(cstrx(.Item("note")))
                .Item("multipla") = code(cstrx(.Item("multipla")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the same eight columns. They are listed in a different order from the encoder,
    ''' which has no effect.
    ''' </summary>
    Public Sub decodifica_immunizzazioni(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "categoria")
                decodeField(.Rows(i), "codice_categoria")
                decodeField(.Rows(i), "codice_stato")
                decodeField(.Rows(i), "stato")
                decodeField(.Rows(i), "indicatore")
                decodeField(.Rows(i), "codice_indicatore")
                decodeField(.Rows(i), "note")
                decodeField(.Rows(i), "multipla")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the three diagnoses, the two nosological codes and the ICD code.
    ''' </summary>
    Public Sub codifica_malattia(ByRef myDS As DataSet)
        Dim i, howmany As Integer

        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                'Malattie
                .Item("diagnosi_1") = code(cstrx(.Item("diagnosi_1")))
                .Item("diagnosi_2") = code(cstrx(.Item("diagnosi_2")))
                .Item("diagnosi_3") = code(cstrx(.Item("diagnosi_3")))
                .Item("codice_nosologico_2") = code(cstrx(.Item("codice_nosologico_2")))
                .Item("codice_nosologico_1") = code(cstrx(.Item("codice_nosologico_1")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the six columns encoded by codifica_malattia.
    ''' </summary>
    Public Sub decodifica_malattia(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "diagnosi_1")
                decodeField(.Rows(i), "diagnosi_2")
                decodeField(.Rows(i), "diagnosi_3")
                decodeField(.Rows(i), "codice_nosologico_2")
                decodeField(.Rows(i), "codice_nosologico_1")
                decodeField(.Rows(i), "codice_icd")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the eight monitoring readings. The numbers are stored as hex text like every other
    ''' encoded value.
    ''' </summary>
    Public Sub codifica_monitoraggio(ByRef myDS As DataSet)
        Dim i, howmany As Integer

        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("massima") = code(cstrx(.Item("massima")))
                .Item("minima") = code(cstrx(.Item("minima")))
                .Item("primo") = code(cstrx(.Item("primo")))
                .Item("secondo") = code(cstrx(.Item("secondo")))
                .Item("terzo") = code(cstrx(.Item("terzo")))
                .Item("quarto") = code(cstrx(.Item("quarto")))
                .Item("quinto") = code(cstrx(.Item("quinto")))
                .Item("sesto") = code(cstrx(.Item("sesto")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the eight readings encoded by codifica_monitoraggio. Each comes back as text, not
    ''' as a number.
    ''' </summary>
    Public Sub decodifica_monitoraggio(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "massima")
                decodeField(.Rows(i), "minima")
                decodeField(.Rows(i), "primo")
                decodeField(.Rows(i), "secondo")
                decodeField(.Rows(i), "terzo")
                decodeField(.Rows(i), "quarto")
                decodeField(.Rows(i), "quinto")
                decodeField(.Rows(i), "sesto")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the problem text and its ICD code. codifica_rischi works on the same two column
    ''' names.
    ''' </summary>
    Public Sub codifica_problemi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("problema") = code(cstrx(.Item("problema")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_problemi.
    ''' </summary>
    Public Sub decodifica_problemi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "problema")
                decodeField(.Rows(i), "codice_icd")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the intervention text and its DRG code.
    ''' </summary>
    Public Sub codifica_interventi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("intervento") = code(cstrx(.Item("intervento")))
                .Item("codice_drg") = code(cstrx(.Item("codice_drg")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_interventi.
    ''' </summary>
    Public Sub decodifica_interventi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "intervento")
                decodeField(.Rows(i), "codice_drg")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Same columns as codifica_problemi, applied to the risk rows.
    ''' </summary>
    Public Sub codifica_rischi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("problema") = code(cstrx(.Item("problema")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_rischi.
    ''' </summary>
    Public Sub decodifica_rischi(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "problema")
                decodeField(.Rows(i), "codice_icd")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the allergy description and its ATC code.
    ''' </summary>
    Public Sub codifica_allergie(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("descrizione") = code(cstrx(.Item("descrizione")))
                .Item("codice_atc") = code(cstrx(.Item("codice_atc")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_allergie.
    ''' </summary>
    Public Sub decodifica_allergie(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "descrizione")
                decodeField(.Rows(i), "codice_atc")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Only the reminder text is encoded.
    ''' </summary>
    Public Sub codifica_promemoria(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("promemoria") = code(cstrx(.Item("promemoria")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_promemoria.
    ''' </summary>
    Public Sub decodifica_promemoria(ByRef myDS As DataSet)
        Dim i, howmany As Integer

        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "promemoria")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes nine prescription header columns, covering exemptions, ICD, note, the SISS id and
    ''' the two oscuramentoDatiMotivo columns.
    ''' </summary>
    Public Sub codifica_ricette(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("esenzione_numero") = code(cstrx(.Item("esenzione_numero")))
                .Item("esenzione_numero_patologia") = code(cstrx(.Item("esenzione_numero_patologia")))
                .Item("esenzione_numero_reddito") = code(cstrx(.Item("esenzione_numero_reddito")))
                .Item("esenzione_numero_invalidita") = code(cstrx(.Item("esenzione_numero_invalidita")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
                .Item("nota") = code(cstrx(.Item("nota")))
                .Item("id_siss") = code(cstrx(.Item("id_siss")))
                .Item("oscuramentoDatiMotivo") = code(cstrx(.Item("oscuramentoDatiMotivo")))
                .Item("oscuramentoDatiMotivoCodice") = code(cstrx(.Item("oscuramentoDatiMotivoCodice")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the nine columns encoded by codifica_ricette.
    ''' </summary>
    Public Sub decodifica_ricette(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "esenzione_numero")
                decodeField(.Rows(i), "esenzione_numero_patologia")
                decodeField(.Rows(i), "esenzione_numero_reddito")
                decodeField(.Rows(i), "esenzione_numero_invalidita")
                decodeField(.Rows(i), "codice_icd")
                decodeField(.Rows(i), "nota")
                decodeField(.Rows(i), "id_siss")
                decodeField(.Rows(i), "oscuramentoDatiMotivo")
                decodeField(.Rows(i), "oscuramentoDatiMotivoCodice")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes twelve drug-line columns of a prescription.
    ''' </summary>
    Public Sub codifica_ricette_dettaglio(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("nome") = code(cstrx(.Item("nome")))
                .Item("dosaggio") = code(cstrx(.Item("dosaggio")))
                .Item("nota_cuf") = code(cstrx(.Item("nota_cuf")))
                .Item("ssn") = code(cstrx(.Item("ssn")))
                .Item("esenzione") = code(cstrx(.Item("esenzione")))
                .Item("codice_aic") = code(cstrx(.Item("codice_aic")))
                .Item("codice_reg") = code(cstrx(.Item("codice_reg")))
                .Item("codice_atc") = code(cstrx(.Item("codice_atc")))
                .Item("caselle_a_disposizione_regione") = code(cstrx(.Item("caselle_a_disposizione_regione")))
                .Item("nota_reg") = code(cstrx(.Item("nota_reg")))
                .Item("codice_principio") = code(cstrx(.Item("codice_principio")))
                .Item("nota_farmaco") = code(cstrx(.Item("nota_farmaco")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the twelve columns encoded by codifica_ricette_dettaglio.
    ''' </summary>
    Public Sub decodifica_ricette_dettaglio(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "nome")
                decodeField(.Rows(i), "dosaggio")
                decodeField(.Rows(i), "nota_cuf")
                decodeField(.Rows(i), "ssn")
                decodeField(.Rows(i), "esenzione")
                decodeField(.Rows(i), "codice_aic")
                decodeField(.Rows(i), "codice_reg")
                decodeField(.Rows(i), "codice_atc")
                decodeField(.Rows(i), "caselle_a_disposizione_regione")
                decodeField(.Rows(i), "nota_reg")
                decodeField(.Rows(i), "codice_principio")
                decodeField(.Rows(i), "nota_farmaco")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes eighteen columns of the temporary prescription rows, including the header-level
    ''' exemption and ICD fields.
    ''' </summary>
    Public Sub codifica_ricette_temp(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("nome") = code(cstrx(.Item("nome")))
                .Item("dosaggio") = code(cstrx(.Item("dosaggio")))
                .Item("ssn") = code(cstrx(.Item("ssn")))
                .Item("nota_cuf") = code(cstrx(.Item("nota_cuf")))
                .Item("esenzione") = code(cstrx(.Item("esenzione")))
                .Item("esenzione_numero_invalidita") = code(cstrx(.Item("esenzione_numero_invalidita")))
                .Item("esenzione_numero_patologia") = code(cstrx(.Item("esenzione_numero_patologia")))
                .Item("esenzione_numero_reddito") = code(cstrx(.Item("esenzione_numero_reddito")))
                .Item("caselle_a_disposizione_regione") = code(cstrx(.Item("caselle_a_disposizione_regione")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
                .Item("codice_aic") = code(cstrx(.Item("codice_aic")))
                .Item("codice_reg") = code(cstrx(.Item("codice_reg")))
                .Item("codice_atc") = code(cstrx(.Item("codice_atc")))
                .Item("nota_reg") = code(cstrx(.Item("nota_reg")))
                .Item("codice_principio") = code(cstrx(.Item("codice_principio")))
                .Item("tipo_ricetta") = code(cstrx(.Item("tipo_ricetta")))
                .Item("regime_ssn") = code(cstrx(.Item("regime_ssn")))
                .Item("nota_farmaco") = code(cstrx(.Item("nota_farmaco")))
            End With
        Next
    End Sub

    ''' <summary>
    ''' Restores the eighteen columns encoded by codifica_ricette_temp.
    ''' </summary>
    Public Sub decodifica_ricette_temp(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "nome")
                decodeField(.Rows(i), "dosaggio")
                decodeField(.Rows(i), "ssn")
                decodeField(.Rows(i), "nota_cuf")
                decodeField(.Rows(i), "esenzione")
                decodeField(.Rows(i), "esenzione_numero_invalidita")
                decodeField(.Rows(i), "esenzione_numero_patologia")
                decodeField(.Rows(i), "esenzione_numero_reddito")
                decodeField(.Rows(i), "caselle_a_disposizione_regione")
                decodeField(.Rows(i), "codice_icd")
                decodeField(.Rows(i), "codice_aic")
                decodeField(.Rows(i), "codice_reg")
                decodeField(.Rows(i), "codice_atc")
                decodeField(.Rows(i), "nota_reg")
                decodeField(.Rows(i), "codice_principio")
                decodeField(.Rows(i), "tipo_ricetta")
                decodeField(.Rows(i), "regime_ssn")
                decodeField(.Rows(i), "nota_farmaco")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the visit memo, syndrome and ICD columns.
    ''' </summary>
    Public Sub codifica_visite(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("memo") = code(cstrx(.Item("memo")))
                .Item("sindrome") = code(cstrx(.Item("sindrome")))
                .Item("icd") = code(cstrx(.Item("icd")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_visite.
    ''' </summary>
    Public Sub decodifica_visite(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "memo")
                decodeField(.Rows(i), "sindrome")
                decodeField(.Rows(i), "icd")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes name, surname, codice_fiscale, email and the fifty columns abi0 to abi49. The
    ''' password column is not touched here.
    ''' </summary>
    Public Sub codifica_utenti(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("nome") = code(cstrx(.Item("nome")))
                .Item("cognome") = code(cstrx(.Item("cognome")))
                .Item("codice_fiscale") = code(cstrx(.Item("codice_fiscale")))
                .Item("email") = code(cstrx(.Item("email")))
                .Item("abi0") = code(cstrx(.Item("abi0")))
                .Item("abi1") = code(cstrx(.Item("abi1")))
                .Item("abi2") = code(cstrx(.Item("abi2")))
                .Item("abi3") = code(cstrx(.Item("abi3")))
                .Item("abi4") = code(cstrx(.Item("abi4")))
                .Item("abi5") = code(cstrx(.Item("abi5")))
                .Item("abi6") = code(cstrx(.Item("abi6")))
                .Item("abi7") = code(cstrx(.Item("abi7")))
                .Item("abi8") = code(cstrx(.Item("abi8")))
                .Item("abi9") = code(cstrx(.Item("abi9")))
                .Item("abi10") = code(cstrx(.Item("abi10")))
                .Item("abi11") = code(cstrx(.Item("abi11")))
                .Item("abi12") = code(cstrx(.Item("abi12")))
                .Item("abi13") = code(cstrx(.Item("abi13")))
                .Item("abi14") = code(cstrx(.Item("abi14")))
                .Item("abi15") = code(cstrx(.Item("abi15")))
                .Item("abi16") = code(cstrx(.Item("abi16")))
                .Item("abi17") = code(cstrx(.Item("abi17")))
                .Item("abi18") = code(cstrx(.Item("abi18")))
                .Item("abi19") = code(cstrx(.Item("abi19")))
                .Item("abi20") = code(cstrx(.Item("abi20")))
                .Item("abi21") = code(cstrx(.Item("abi21")))
                .Item("abi22") = code(cstrx(.Item("abi22")))
                .Item("abi23") = code(cstrx(.Item("abi23")))
                .Item("abi24") = code(cstrx(.Item("abi24")))
                .Item("abi25") = code(cstrx(.Item("abi25")))
                .Item("abi26") = code(cstrx(.Item("abi26")))
                .Item("abi27") = code(cstrx(.Item("abi27")))
                .Item("abi28") = code(cstrx(.Item("abi28")))
                .Item("abi29") = code(cstrx(.Item("abi29")))
                .Item("abi30") = code(cstrx(.Item("abi30")))
                .Item("abi31") = code(cstrx(.Item("abi31")))
                .Item("abi32") = code(cstrx(.Item("abi32")))
                .Item("abi33") = code(cstrx(.Item("abi33")))
                .Item("abi34") = code(cstrx(.Item("abi34")))
                .Item("abi35") = code(cstrx(.Item("abi35")))
                .Item("abi36") = code(cstrx(.Item("abi36")))
                .Item("abi37") = code(cstrx(.Item("abi37")))
                .Item("abi38") = code(cstrx(.Item("abi38")))
                .Item("abi39") = code(cstrx(.Item("abi39")))
                .Item("abi40") = code(cstrx(.Item("abi40")))
                .Item("abi41") = code(cstrx(.Item("abi41")))
                .Item("abi42") = code(cstrx(.Item("abi42")))
                .Item("abi43") = code(cstrx(.Item("abi43")))
                .Item("abi44") = code(cstrx(.Item("abi44")))
                .Item("abi45") = code(cstrx(.Item("abi45")))
                .Item("abi46") = code(cstrx(.Item("abi46")))
                .Item("abi47") = code(cstrx(.Item("abi47")))
                .Item("abi48") = code(cstrx(.Item("abi48")))
                .Item("abi49") = code(cstrx(.Item("abi49")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Also passes password through decodeField. A stored Hash_SHA512 value has 88 characters and a
    ''' temporary one 91, and neither is a multiple of 16, so decode returns both unchanged.
    ''' </summary>
    Public Sub decodifica_utenti(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "password")
                decodeField(.Rows(i), "nome")
                decodeField(.Rows(i), "cognome")
                decodeField(.Rows(i), "codice_fiscale")
                decodeField(.Rows(i), "email")
                decodeField(.Rows(i), "abi0")
                decodeField(.Rows(i), "abi1")
                decodeField(.Rows(i), "abi2")
                decodeField(.Rows(i), "abi3")
                decodeField(.Rows(i), "abi4")
                decodeField(.Rows(i), "abi5")
                decodeField(.Rows(i), "abi6")
                decodeField(.Rows(i), "abi7")
                decodeField(.Rows(i), "abi8")
                decodeField(.Rows(i), "abi9")
                decodeField(.Rows(i), "abi10")
                decodeField(.Rows(i), "abi11")
                decodeField(.Rows(i), "abi12")
                decodeField(.Rows(i), "abi13")
                decodeField(.Rows(i), "abi14")
                decodeField(.Rows(i), "abi15")
                decodeField(.Rows(i), "abi16")
                decodeField(.Rows(i), "abi17")
                decodeField(.Rows(i), "abi18")
                decodeField(.Rows(i), "abi19")
                decodeField(.Rows(i), "abi20")
                decodeField(.Rows(i), "abi21")
                decodeField(.Rows(i), "abi22")
                decodeField(.Rows(i), "abi23")
                decodeField(.Rows(i), "abi24")
                decodeField(.Rows(i), "abi25")
                decodeField(.Rows(i), "abi26")
                decodeField(.Rows(i), "abi27")
                decodeField(.Rows(i), "abi28")
                decodeField(.Rows(i), "abi29")
                decodeField(.Rows(i), "abi30")
                decodeField(.Rows(i), "abi31")
                decodeField(.Rows(i), "abi32")
                decodeField(.Rows(i), "abi33")
                decodeField(.Rows(i), "abi34")
                decodeField(.Rows(i), "abi35")
                decodeField(.Rows(i), "abi36")
                decodeField(.Rows(i), "abi37")
                decodeField(.Rows(i), "abi38")
                decodeField(.Rows(i), "abi39")
                decodeField(.Rows(i), "abi40")
                decodeField(.Rows(i), "abi41")
                decodeField(.Rows(i), "abi42")
                decodeField(.Rows(i), "abi43")
                decodeField(.Rows(i), "abi44")
                decodeField(.Rows(i), "abi45")
                decodeField(.Rows(i), "abi46")
                decodeField(.Rows(i), "abi47")
                decodeField(.Rows(i), "abi48")
                decodeField(.Rows(i), "abi49")

            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes eight admission columns, from the request text to the SISS id.
    ''' </summary>
    Public Sub codifica_ricoveri(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("testo_richiesta") = code(cstrx(.Item("testo_richiesta")))
                .Item("note_ricovero") = code(cstrx(.Item("note_ricovero")))
                .Item("scheda_invio") = code(cstrx(.Item("scheda_invio")))
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
                .Item("codice_pruo") = code(cstrx(.Item("codice_pruo")))
                .Item("struttura") = code(cstrx(.Item("struttura")))
                .Item("numero_pratica") = code(cstrx(.Item("numero_pratica")))
                .Item("id_siss") = code(cstrx(.Item("id_siss")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' With subset True, only the request text and the admission notes are decoded. With subset
    ''' False, all eight columns from codifica_ricoveri are decoded.
    ''' </summary>
    Public Sub decodifica_ricoveri(ByRef myDS As DataSet, Optional ByVal subset As Boolean = False)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "testo_richiesta")
                decodeField(.Rows(i), "note_ricovero")
                If Not subset Then
                    decodeField(.Rows(i), "scheda_invio")
                    decodeField(.Rows(i), "codice_icd")
                    decodeField(.Rows(i), "codice_pruo")
                    decodeField(.Rows(i), "struttura")
                    decodeField(.Rows(i), "numero_pratica")
                    decodeField(.Rows(i), "id_siss")
                End If
            End With
        Next
    End Sub

    ''' <summary>
    ''' Encodes the DRG code and its description.
    ''' </summary>
    Public Sub codifica_ricoveri_drg(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("codice_drg") = code(cstrx(.Item("codice_drg")))
                .Item("descrizione") = code(cstrx(.Item("descrizione")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_ricoveri_drg.
    ''' </summary>
    Public Sub decodifica_ricoveri_drg(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "codice_drg")
                decodeField(.Rows(i), "descrizione")
            End With
        Next
    End Sub

    ''' <summary>
    ''' Encodes the ICD code and its description.
    ''' </summary>
    Public Sub codifica_ricoveri_icd(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("codice_icd") = code(cstrx(.Item("codice_icd")))
                .Item("descrizione") = code(cstrx(.Item("descrizione")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_ricoveri_icd.
    ''' </summary>
    Public Sub decodifica_ricoveri_icd(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "codice_icd")
                decodeField(.Rows(i), "descrizione")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes ten invoice columns: the recipient's name, address, tax codes, the note and the row
    ''' description and code.
    ''' </summary>
    Public Sub codifica_fatture(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("intestazione") = code(cstrx(.Item("intestazione")))
                .Item("indirizzo") = code(cstrx(.Item("indirizzo")))
                .Item("comune") = code(cstrx(.Item("comune")))
                .Item("cap") = code(cstrx(.Item("cap")))
                .Item("provincia") = code(cstrx(.Item("provincia")))
                .Item("codice_fiscale") = code(cstrx(.Item("codice_fiscale")))
                .Item("partita_iva") = code(cstrx(.Item("partita_iva")))
                .Item("nota") = code(cstrx(.Item("nota")))
                .Item("rigo_descrizione") = code(cstrx(.Item("rigo_descrizione")))
                .Item("rigo_codice") = code(cstrx(.Item("rigo_codice")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Restores the ten columns encoded by codifica_fatture.
    ''' </summary>
    Public Sub decodifica_fatture(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "intestazione")
                decodeField(.Rows(i), "indirizzo")
                decodeField(.Rows(i), "comune")
                decodeField(.Rows(i), "cap")
                decodeField(.Rows(i), "provincia")
                decodeField(.Rows(i), "codice_fiscale")
                decodeField(.Rows(i), "partita_iva")
                decodeField(.Rows(i), "nota")
                decodeField(.Rows(i), "rigo_descrizione")
                decodeField(.Rows(i), "rigo_codice")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Encodes the service text and the row code of each invoice line.
    ''' </summary>
    Public Sub codifica_fatture_dettaglio(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0).Rows(i)
                .Item("prestazione") = code(cstrx(.Item("prestazione")))
                .Item("rigo_codice") = code(cstrx(.Item("rigo_codice")))
            End With
        Next
    End Sub
    ''' <summary>
    ''' Counterpart of codifica_fatture_dettaglio.
    ''' </summary>
    Public Sub decodifica_fatture_dettaglio(ByRef myDS As DataSet)
        Dim i, howmany As Integer
        howmany = myDS.Tables(0).Rows.Count
        For i = 0 To howmany - 1
            With myDS.Tables(0)
                decodeField(.Rows(i), "prestazione")
                decodeField(.Rows(i), "rigo_codice")
            End With
        Next
    End Sub
    ''' <summary>
    ''' Builds a salt of salt_bytes characters, each drawn independently and uniformly from
    ''' allowedCharacters using a cryptographic generator. The default set has 81 characters, and
    ''' the default length is 64. A count of 0 or less gives "". An empty allowedCharacters makes
    ''' RandomIndex return 0, and the indexing then throws.
    ''' </summary>
    Public Shared Function Create_salt(Optional ByVal salt_bytes As Integer = 64, Optional ByVal allowedCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789!@#$%^&*()_+=][}{<>") As String
        Dim salt As String = ""
        Using rng As New RNGCryptoServiceProvider()
            For i As Integer = 1 To salt_bytes
                salt = salt & allowedCharacters(RandomIndex(rng, allowedCharacters.Length))
            Next
        End Using
        Return salt
    End Function
    ''' <summary>
    ''' Returns a uniform index from 0 to upperExclusive - 1 by rejection sampling over random
    ''' 32-bit values. Example: for 81, UInteger.MaxValue Mod 81 = 48, so limit = 4294967247 = 81 ×
    ''' 53024287. The 49 values at or above limit are drawn again, and every index keeps the same
    ''' number of source values.
    ''' </summary>
    Private Shared Function RandomIndex(ByVal rng As RandomNumberGenerator, ByVal upperExclusive As Integer) As Integer
        ' A range of 0 or 1 allows at most index 0, so no random bytes are used.
        If upperExclusive <= 1 Then Return 0
        Dim buffer(3) As Byte
        Dim range As UInteger = CUInt(upperExclusive)
        ' limit is the largest multiple of range that does not exceed UInteger.MaxValue, so values
        ' below it split evenly over the indexes.
        Dim limit As UInteger = UInteger.MaxValue - (UInteger.MaxValue Mod range)
        Dim value As UInteger
        Do
            rng.GetBytes(buffer)
            value = BitConverter.ToUInt32(buffer, 0)
        Loop While value >= limit
        ' The result is below range, which came from an Integer, so CInt cannot overflow.
        Return CInt(value Mod range)
    End Function
    ''' <summary>
    ''' The text is trimmed, the salt is appended as is, and the UTF-8 bytes are hashed with SHA-512
    ''' and returned in Base64. The digest is 64 bytes, so the result is always 88 characters ending
    ''' in "==". The private Hash uses UTF-16 and hex instead, so the two outputs cannot be
    ''' compared.
    ''' </summary>
    Public Shared Function Hash_SHA512(ByVal text As String, ByVal salt As String) As String
        Dim data() As Byte = Encoding.UTF8.GetBytes(text.Trim() & salt)
        Dim h_data() As Byte = New SHA512Managed().ComputeHash(data)
        Return Convert.ToBase64String(h_data)
    End Function
    ''' <summary>
    ''' Installs the built-in key and IV, then decides no_encoding from the global parameters. Those
    ''' must already be loaded before any Security is created, including inside encode_string and
    ''' decode_string. Once set to True by any of the checks below, no later check sets it back.
    ''' </summary>
    Public Sub New()
        defineKey("KEY1_PLACEHOLDER", "IV_PLHDR")
        ' The server list is pipe-separated. Entries are compared as written, while the configured
        ' address and URL are trimmed before comparison.
        Dim servers() As String = [Global].obj_Parametri.Rete_NoCrypt_Srvs.Split("|"c)
        For Each server As String In servers
            ' In socket mode ("S"), the server address must equal an entry exactly. In URL mode
            ' ("N"), the URL must start with an entry. Any other value matches nothing and leaves
            ' encoding on.
            Select Case [Global].obj_Parametri.RETE_Usa_Socket
                Case "S"
                    If [Global].obj_Parametri.RETE_Server_ADDR.Trim() = server Then
                        no_encoding = True
                        Exit For
                    End If
                Case "N"
                    If [Global].obj_Parametri.URL_Rete.Trim().StartsWith(server) Then
                        no_encoding = True
                        Exit For
                    End If
            End Select
        Next
        ' A holder object with the additional-product flag set turns encoding off regardless of
        ' the server list. A missing holder leaves the previous decision in place.
        If [Global].GB.obj_Titolare IsNot Nothing AndAlso [Global].GB.obj_Titolare.prodotti_aggiuntivi.ExCup2000 Then no_encoding = True
        ' Only while a debugger is attached, a marker file at a fixed path also turns encoding
        ' off. The file is checked only if encoding is still on.
        If Debugger.IsAttached Then
            If Not no_encoding Then no_encoding = File.Exists("C:\Cysalin\JALNENORNet\Bin\nocrypt.srv")
        End If
    End Sub

    ''' <summary>
    ''' Stateless helpers around Hash_SHA512 for three stored forms of a password. The plain form
    ''' hashes the trimmed text. The case-insensitive form hashes the upper-cased text wrapped in
    ''' fixed markers. The temporary form hashes the text with a suffix and prefixes three reversed
    ''' characters. The class also checks whether a new password is acceptable.
    ''' </summary>
    Public Class Passwords
        ''' <summary>
        ''' Appended to the password before a temporary hash is made, so the temporary hash differs
        ''' from the plain hash of the same password.
        ''' </summary>
        Private Const forcePasswordChangeSuffix As String = "_$%ASIUjkus?^"

        ''' <summary>
        ''' Checks the plain form only. With storedSalt omitted, the hash is computed with no salt.
        ''' </summary>
        Public Shared Function Verify_password(ByVal passwordToTest As String, ByVal storedHash As String, Optional ByVal storedSalt As String = "") As Boolean
            Return storedHash = Security.Hash_SHA512(Trim(passwordToTest), storedSalt)
        End Function
        ''' <summary>
        ''' Produces the plain form. Storing its result lets the first comparison in Verify_password
        ''' with a user record match.
        ''' </summary>
        Public Shared Function Hash_password(ByVal password As String, ByVal salt As String) As String
            Return Security.Hash_SHA512(password, salt)
        End Function
        ''' <summary>
        ''' A Base64 SHA-512 hash always ends with one data character followed by "==". The reversed
        ''' last three characters therefore start with "==": a hash ending "Q==" gets the prefix
        ''' "==Q". The stored value is 91 characters, and 91 Mod 4 = 3 is the length test
        ''' Is_temporary_password relies on.
        ''' </summary>
        Public Shared Function Hash_temporary_password(ByVal password As String, ByVal salt As String) As String
            Dim hashed As String = Security.Hash_SHA512(password & forcePasswordChangeSuffix, salt)
            Return New String(hashed.Substring(hashed.Length - 3).ToCharArray().Reverse().ToArray()) & hashed
        End Function
        ''' <summary>
        ''' The password is not upper-cased here. Verify_password upper-cases the attempt before
        ''' wrapping it, so a stored value verifies only if it was built from the upper-case form.
        ''' </summary>
        Public Shared Function Hash_case_insensitive_password(ByVal password As String, ByVal salt As String) As String
            Return Security.Hash_SHA512("§°" & password & "*§", salt)
        End Function
        ''' <summary>
        ''' The trimmed attempt is tried in the plain form first. If that fails, both the
        ''' case-insensitive and the temporary form are computed, since Or does not short-circuit,
        ''' and a match with either is accepted.
        ''' </summary>
        Public Shared Function Verify_password(ByVal passwordToTest As String, ByVal utente As Record_Utenti) As Boolean
            If utente.password = Security.Hash_SHA512(passwordToTest.Trim(), utente.password_salt) Then
                Return True
            Else
                Return utente.password = Security.Hash_SHA512("§°" & passwordToTest.Trim().ToUpper() & "*§", utente.password_salt) Or utente.password = Hash_temporary_password(passwordToTest.Trim(), utente.password_salt)
            End If
        End Function
        ''' <summary>
        ''' A plain stored hash has 88 characters (Mod 4 = 0) and a temporary one 91 (Mod 4 = 3), so
        ''' only the temporary form enters the branch. There, the first three characters reversed
        ''' become the expected tail. Otherwise the tail is a new GUID string, whose hyphens cannot
        ''' occur in Base64, so only the direct hash comparison can succeed.
        ''' </summary>
        Public Shared Function Is_temporary_password(ByVal passwordToTest As String, ByVal user As Record_Utenti) As Boolean
            Dim storedPassword As String = user.password
            Dim reversedPrefix As String = Guid.NewGuid().ToString()
            If storedPassword.Length Mod 4 = 3 Then
                storedPassword = user.password.Substring(4)
                reversedPrefix = New String(user.password.Substring(0, 3).ToCharArray().Reverse().ToArray())
            End If
            Return storedPassword.EndsWith(reversedPrefix) Or storedPassword = Security.Hash_SHA512(passwordToTest.Trim() & forcePasswordChangeSuffix, user.password_salt)
        End Function
        ''' <summary>
        ''' True when the stored hash equals the case-insensitive hash of an empty password, which
        ''' is just the markers, under the user's salt.
        ''' </summary>
        Public Shared Function Is_empty_password(ByVal user As Record_Utenti) As Boolean
            Return user.password = Hash_case_insensitive_password("", user.password_salt)
        End Function
        ''' <summary>
        ''' The checks run in order: complexity, then that both entries match after trimming, then
        ''' that the password differs from the current one. Each failure shows one message box and
        ''' returns False, so this needs an interactive session. Because Verify_password is used, a
        ''' new password matching the current one in any stored form is refused.
        ''' </summary>
        Public Shared Function Validate_new_password(ByVal user As Record_Utenti, ByVal nuovaPassword As String, ByVal nuovaPasswordConferma As String) As Boolean
            Dim titolo As String = "Verifica nuova password"
            Dim errori As String = ""
            If Not Validate_password_complexity(nuovaPassword, errori) Then
                MsgBox("Sono stati rilevati i seguenti errori nella password:" & vbCrLf & errori, MsgBoxStyle.Information, titolo)
                Return False
            Else
                If nuovaPassword.Trim() <> nuovaPasswordConferma.Trim() Then
                    MsgBox("La nuova password dev'essere inserita due volte nello stesso modo!", MsgBoxStyle.Information, titolo)
                    Return False
                Else
                    If Verify_password(nuovaPassword, user) Then
                        MsgBox("La nuova password non é valida perché uguale alla precedente!", MsgBoxStyle.Information, titolo)
                        Return False
                    Else
                        Return True
                    End If
                End If
            End If
        End Function
        ''' <summary>
        ''' Problems are appended to returnMessage, and the result is True only if it is still empty
        ''' at the end. A caller passing a non-empty string therefore always gets False. Example:
        ''' "password1" passes. "abcdefgh" fails for lack of a digit. "Password" fails for lack of a
        ''' digit and because it equals PASSWORD once upper-cased.
        ''' </summary>
        Public Shared Function Validate_password_complexity(ByVal Password As String, ByRef returnMessage As String) As Boolean
            Dim minLunghezza As Integer = 8
            Dim minLettere As Integer = 1
            Dim minNumeri As Integer = 1
            Dim lettere As New Regex("[A-Za-z]")
            Dim numeri As New Regex("[0-9]")
            ' Spaces at the ends do not count toward the 8 characters, while letters and digits
            ' are counted on the untrimmed string. Only unaccented ASCII letters count as letters.
            If Password.Trim().Length < minLunghezza Then returnMessage = returnMessage & "- la password deve avere una lunghezza di almeno 8 caratteri" & vbCrLf
            ' The If picks the singular or plural ending from the minimum, so with 1 the message
            ' says "carattere" and, for digits, "numero".
            If lettere.Matches(Password).Count < minLettere Then returnMessage = returnMessage & String.Format("- la password deve contenere almeno {0} caratter{1}", minLettere, If(minLettere = 1, "e", "i")) & vbCrLf
            If numeri.Matches(Password).Count < minNumeri Then returnMessage = returnMessage & String.Format("- la password deve contenere almeno {0} numer{1}", minNumeri, If(minNumeri = 1, "o", "i")) & vbCrLf
            If Trim(Password.ToUpper()) = "PASSWORD" Then returnMessage = returnMessage & "- non è possibile utilizzare """ & Password & """ come password!" & vbCrLf
            Return String.IsNullOrEmpty(returnMessage)
        End Function
        ''' <summary>
        ''' Builds an eight-digit code from the current day, month, two-digit year and hour. A fixed
        ''' offset is added to the ddMMyyHH number, and the digits are then picked in the order
        ''' given by one table row chosen by the hour. The code stays the same for a whole hour, and
        ''' hours 12 apart, such as 3 and 15, use the same row.
        ''' </summary>
        Public Shared Function PasswordSOS() As String
            Dim base, result As String
            Dim riga As Short
            Dim adesso As DateTime
            Dim sequenze(11) As String
            sequenze(0) = "56147823"
            sequenze(1) = "86254713"
            sequenze(2) = "32614758"
            sequenze(3) = "85674231"
            sequenze(4) = "13265487"
            sequenze(5) = "71843526"
            sequenze(6) = "46152837"
            sequenze(7) = "38745126"
            sequenze(8) = "65487213"
            sequenze(9) = "26568374"
            sequenze(10) = "58127463"
            sequenze(11) = "65278431"
            adesso = Now
            ' ddMMyyHH uses a 24-hour hour, so the sum lies between 24067361 and 54187284 and
            ' always has eight digits. StrPad's left padding with "0" only guarantees that length.
            base = StrPad(CStr(CDbl("23057361") + CInt(Format(adesso, "ddMMyyHH"))), "0", 8, 0)
            ' An hour from 0 to 23, taken Mod 12, gives a row from 0 to 11, one for each entry of
            ' sequenze.
            riga = CShort(CInt(adesso.ToString("HH")) Mod 12)
            result = ""
            ' Each digit of the row is a 1-based position in base, and the character at that
            ' position is appended, giving eight characters.
            For i As Integer = 1 To 8
                result = result & Mid(base, CShort(Mid(sequenze(riga), i, 1)), 1)
            Next
            Return result
        End Function
        ''' <summary>
        ''' With nTipo 0 the padding goes on the left, with 1 on the right, and any other value
        ''' leaves s unchanged. A string already at least nLung long is returned untrimmed. StrDup
        ''' repeats only the first character of sCar. Example: StrPad("123", "0", 5, 0) gives
        ''' "00123".
        ''' </summary>
        Private Shared Function StrPad(ByVal s As String, ByVal sCar As String, ByVal nLung As Integer, ByVal nTipo As Short) As String
            Dim riempimento As String
            Dim lunghezza As Integer = Len(s)
            If lunghezza < nLung Then
                Dim mancanti As Integer = nLung - lunghezza
                riempimento = Left(StrDup(mancanti, sCar), mancanti)
                Select Case nTipo
                    Case 0
                        s = riempimento & s
                    Case 1
                        s = s & riempimento
                End Select
            End If
            Return s
        End Function
    End Class
End Class
