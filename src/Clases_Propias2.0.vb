''' <summary>
''' Provides a two-layer XOR string cipher, small value-conversion helpers, zip packaging of files
''' and a fixed set of content-type names. LORNEVANCifrar XORs the text with a keystream built from
''' the key's character codes and writes each result as two hex digits. It can then pass that hex
''' text through a second XOR, using a block derived from a numeric argument, and append the block.
''' LORNEVANDescifrar reads the block back from the tail and undoes both layers in reverse order, so
''' both calls must agree on aDOBLE_Encripta. SharedUtils offers SQL quoting, null defaulting and
''' two routines that copy files into a temporary folder, zip it and delete the folder, while
''' TipoEncabezado exposes MIME strings through shared instances.
''' </summary>
Public Class LORNEVANCifrado
    'Algoritmo simetrico de cifrado/descifrado de cadenas LORNEVAN
    'Basado en el uso del operador XOR

    Const cCodeSys As Integer = 971977, cCodeInc As Integer = 100000000, cCodeMult As Short = 1000
    '2 claves una para el primer cifrado de texto original y otra de sistema para cifrado de la primera

    Function LORNEVANCifrar(ByVal aTextoDEC As String, ByVal aClave As String, ByVal a_Lic__Bloq_Cad As Integer, ByRef aTextoENC As String, Optional ByRef aDOBLE_Encripta As Boolean = True, Optional ByRef aErrStr As String = "") As Boolean
        ' Encrypts aTextoDEC into aTextoENC and returns True, or returns False with aErrStr set if
        ' a step throws. The first layer doubles the length and the second doubles it again, then
        ' appends the block, so "abc" gives 6 hex characters, then 12, plus 9 for the block, 21 in
        ' all.
        Try
            Dim I As Integer, j As Integer, k As Integer, ClaveToASCII As String, l As Integer, xStr As String
            Dim ClaveN As Integer, Ascii1 As Integer, Ascii2 As Integer, LongClaveN As Integer, xHEX As String
            Dim xClaveBloq As String, xTextoENC As String

            ' The key is expanded to the decimal digits of its character codes, so key "AB"
            ' becomes "6566". The XOR values are then the codes of the digit characters
            ' '6','5','6','6', that is 54, 53, 54, 54, repeated cyclically.
            ClaveToASCII = ""
            LongClaveN = Len(aClave)
            For I = 1 To LongClaveN
                ClaveToASCII = ClaveToASCII & Asc(Mid$(aClave, I, 1))
            Next I

            j = 1
            xTextoENC = ""

            ' An empty key leaves ClaveToASCII empty, so Asc of the empty Mid result throws on the
            ' first character and the function returns False.
            For I = 1 To Len(aTextoDEC)

                'Obtenemos el valor ASCII de cada caracter
                Ascii1 = Asc(Mid$(ClaveToASCII, j, 1))
                j = j + 1

                'verificaos que la clave sea mayor que el texto
                'para esto reutilizamos la misma clave las veces que sea necesario
                If j > Len(ClaveToASCII) Then j = 1

                Ascii2 = Asc(Mid$(aTextoDEC, I, 1))

                'Calculamos el XOR
                ClaveN = Ascii1 Xor Ascii2

                ' Each XOR result is written as exactly two hex digits so the decrypt side can
                ' read fixed pairs; 'a' (97) XOR '6' (54) = 87 gives "57", and 10 gives "A",
                ' padded to "0A". The pairs stay aligned only while every result is below 256.
                xHEX = Hex(ClaveN)                                                                                                                                                                                                                  'Generamos datos hexadecimales
                If Len(xHEX) < 2 Then xHEX = "0" & xHEX
                xTextoENC = xTextoENC & xHEX
            Next I

            'aqui llega si solo sclave de sistema
            If aDOBLE_Encripta = False Then
                ' With aDOBLE_Encripta False, a_Lic__Bloq_Cad is ignored and only the key layer is
                ' applied; LORNEVANDescifrar must then also receive False.
                aTextoENC = xTextoENC
                Return True
            End If

            l = a_Lic__Bloq_Cad
            ' Worked case: a_Lic__Bloq_Cad = 0 gives k = 0 Xor 971977 = 971977 and xClaveBloq =
            ' "100971977". CVal returns a Double, hence the Integer.Parse round trip; l * 1000
            ' throws an overflow, and the function returns False, once it leaves the Integer
            ' range.
            k = (l * Integer.Parse(CVal(cCodeMult).ToString)) Xor cCodeSys

            ' Adding a Double makes CStr produce a plain digit string. The decrypt side strips
            ' exactly Len(CStr(cCodeInc)), nine characters, so the round trip holds while this sum
            ' has nine digits.
            xClaveBloq = CStr(k + CVal(cCodeInc))                                                                                                                                                                                                               'Generamos clave adicional

            ' The block consists of digits, so the second keystream is again made of digit codes;
            ' "100971977" expands to "494848575549575555".
            ClaveToASCII = ""
            For I = 1 To Len(xClaveBloq)
                ClaveToASCII = ClaveToASCII & Asc(Mid$(xClaveBloq, I, 1))                                                                                                                                                                           ' Recorremos cada letra de xClaveBloq y obtenemos su código AscII
            Next I

            j = 1
            xStr = ""

            ' The second pass encrypts the hex characters produced by the first pass, not the
            ' original text, so each input character ends up as four hex digits.
            For I = 1 To Len(xTextoENC)

                'Obtenemos el valor ASCII de cada caracter
                Ascii1 = Asc(Mid$(ClaveToASCII, j, 1))
                j = j + 1

                'verificaos que la clave sea mayor que el texto
                'para esto reutilizamos la misma clave las veces que sea necesario
                If j > Len(ClaveToASCII) Then j = 1

                Ascii2 = Asc(Mid$(xTextoENC, I, 1))

                'Calculamos el XOR
                ClaveN = Ascii1 Xor Ascii2 'ClaveN se utiliza meramente de aux y no es totalmente exacto

                xHEX = Hex(ClaveN)                                                                                                                                                                                                                 ' ' Generamos datos hexadecimales, por cada letra del sringH
                If Len(xHEX) < 2 Then xHEX = "0" & xHEX
                xStr = xStr & xHEX
            Next I


            aTextoENC = xStr + xClaveBloq   ' unismos al final la cadena de la licencia, para poder recibirla en la llamada de descifrar

            Return True

        Catch ex As Exception
            ' Err.Description carries the message of the exception just caught; aTextoENC is only
            ' assigned on the success paths, so it keeps its previous value here.
            aErrStr = Err.Description
            Return False

        End Try

    End Function


    ''' <summary>
    ''' Reverses LORNEVANCifrar. With aDOBLE_Encripta True, it splits off the trailing
    ''' nine-character block and decodes the rest with that block's digit keystream to recover the
    ''' first-layer hex text. It then decodes that text with aClave's keystream. It returns False
    ''' with aErrStr set when something throws, for example when the input is shorter than the
    ''' block.
    ''' </summary>
    Function LORNEVANDescifrar(ByVal aTextoENC As String, ByVal aClave As String, ByRef aTextoDEC As String, Optional ByRef aDOBLE_Encripta As Boolean = True, Optional ByRef aErrStr As String = "") As Boolean

        Try
            Dim I As Integer, j As Integer, ClaveToASCII As String, xStr As String
            Dim ClaveN As Integer, Ascii1 As Integer, LongClaveN As Integer, xHEX As String
            Dim StT1 As String, StT2 As String, StT As String
            Dim cdCDAAnes As Integer

            If aDOBLE_Encripta = False Then
                StT = aTextoENC   'la l original
            Else
                'segundo descifrado
                StT1 = Left(aTextoENC, Len(aTextoENC) - Len(CStr(cCodeInc)))    'texto original
                StT2 = Right(aTextoENC, Len(CStr(cCodeInc))) 'la clave de sistema

                ' Rebuilds the same digit keystream the encrypt side derived from xClaveBloq,
                ' since the block is read back unchanged from the tail.
                ClaveToASCII = ""
                LongClaveN = Len(StT2)
                For I = 1 To LongClaveN
                    ClaveToASCII = ClaveToASCII & Asc(Mid$(StT2, I, 1))
                Next I


                j = 1
                StT = ""

                ' Steps by 2 because every character was written as two hex digits; j advances
                ' once per pair, matching the once-per-character advance in LORNEVANCifrar.
                For I = 1 To Len(StT1) Step 2

                    'Obtenemos el valor ASCII de cada caracter
                    Ascii1 = Asc(Mid$(ClaveToASCII, j, 1))
                    j = j + 1

                    'verificaos que la clave sea mayor que el texto
                    'para esto reutilizamos la misma clave las veces que sea necesario
                    If j > Len(ClaveToASCII) Then j = 1

                    xHEX = Mid(StT1, I, 2)
                    ' Val("&H57") returns 87 as a Double; ToString and Integer.Parse turn it into
                    ' the Integer needed by Xor.
                    cdCDAAnes = Integer.Parse(Val("&H" & xHEX).ToString)

                    'Recuperamos el valor en letra
                    ClaveN = Ascii1 Xor cdCDAAnes

                    StT = StT + Chr(ClaveN)

                Next I
            End If


            ' The outer layer is undone first and the key layer last, mirroring the encrypt order;
            ' this stage also serves the single-layer case, where StT is the input itself.
            ClaveToASCII = ""
            LongClaveN = Len(aClave)
            For I = 1 To LongClaveN
                ClaveToASCII = ClaveToASCII & Asc(Mid$(aClave, I, 1))
            Next I


            j = 1
            xStr = ""

            For I = 1 To Len(StT) Step 2

                'Obtenemos el valor ASCII de cada caracter
                Ascii1 = Asc(Mid$(ClaveToASCII, j, 1))
                j = j + 1

                'verificaos que la clave sea mayor que el texto
                'para esto reutilizamos la misma clave las veces que sea necesario
                If j > Len(ClaveToASCII) Then j = 1

                xHEX = Mid(StT, I, 2)
                cdCDAAnes = Integer.Parse(Val("&H" & xHEX).ToString)

                ' Continuing the encrypt example, pair "57" XOR key digit '6' (54) gives 97, which
                ' Chr turns back into 'a'.
                ClaveN = Ascii1 Xor cdCDAAnes

                xStr = xStr + Chr(ClaveN)

            Next I

            aTextoDEC = xStr

            Return True

        Catch ex As Exception
            aErrStr = Err.Description
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns 0 for Nothing, DBNull or empty text, and whenever conversion throws. Strings are
    ''' normalised with the current culture's separators before Val parses them with '.' as the
    ''' decimal point. The cipher passes it Short and Integer constants, which take the Case Else
    ''' branch.
    ''' </summary>
    Private Function CVal(ByRef aValor As Object) As Double
        'Convert "flexible" format numbers into valid Values, ej. "1.234,25" to 1234.25
        Try
            Dim xStr As String, xThSep As String, xDcSep As String

            ' Formatting 1234 with "#,##0" yields text such as "1,234" or "1.234", so the second
            ' character is the thousands separator; likewise CStr(0.1) gives "0.1" or "0,1".
            xThSep = Mid$(Format(1234, "#,##0"), 2, 1)                                                                                                                                                                                                          'Separator for Thousands
            xDcSep = Mid$(CStr(0.1), 2, 1)                                                                                                                                                                                                                     'Separator for Decimals

            If IsBlank(aValor) Then CVal = 0 : Exit Function
            Select Case VarType(aValor)
                Case VariantType.String
                    xStr = SubstStr(CStr(aValor), xThSep, "")                                                                                                                                                                                           'Remove thousands separator
                    CVal = Val(SubstStr(xStr, xDcSep, "."))                                                                                                                                                                                             'Set "." as decimal separator and convert
                Case VariantType.Single, VariantType.Double, VariantType.Decimal
                    CVal = Convert.ToDouble(aValor)
                Case Else
                    CVal = Val(aValor)
            End Select


        Catch ex As Exception
            CVal = 0


        End Try

    End Function

    ''' <summary>
    ''' Builds the result by finding oldsub in the remaining text, appending what precedes it plus
    ''' newsub, and continuing after the match, so inserted text is never rescanned; "1.234.567"
    ''' with "." replaced by "" gives "1234567". An empty oldsub returns strn unchanged, which also
    ''' avoids an endless search, and any exception yields "".
    ''' </summary>
    Private Function SubstStr(ByRef strn As String, ByRef oldsub As String, ByRef newsub As String, Optional ByRef compare As CompareMethod = CompareMethod.Binary, Optional ByRef FirstOnly As Boolean = False) As String
        'Substitute a substring inside a string
        Try
            Dim posn As Integer
            Dim workstr As String
            Dim Result As String
            Dim lensub As Integer

            If oldsub = "" Or oldsub = newsub Then SubstStr = strn : Exit Function
            posn = 1
            Result = ""
            workstr = strn
            lensub = Len(oldsub)
            ' posn starts at 1 only so the loop is entered; InStr returning 0 ends it.
            While posn
                posn = InStr(1, workstr, oldsub, compare)                                                                                                                                                                                            'Search sub
                If posn Then
                    Result = Result & Left$(workstr, posn - 1) & newsub                                                                                                                                                                                 'Substitute
                    workstr = Mid$(workstr, posn + lensub)
                    If FirstOnly Then Exit While
                End If
            End While
            SubstStr = Result & workstr

        Catch ex As Exception
            SubstStr = ""


        End Try
    End Function


    ''' <summary>
    ''' True for Nothing, DBNull or a value whose ToString is empty; if ToString throws, the Catch
    ''' falls through and the function returns its default False.
    ''' </summary>
    Private Function IsBlank(ByRef Value As Object) As Boolean
        'Checks if the object contains no data.
        Try
            If IsNothing(Value) Then Return True
            Return Not ((Not IsDBNull(Value)) AndAlso (Not IsNothing(Value))) OrElse Value.ToString = ""
        Catch ex As Exception

        End Try
    End Function


End Class

Public Class SharedUtils

    ''' <summary>
    ''' Doubles each single quote and wraps the text in quotes, so it's becomes 'it''s'; numbers
    ''' also come back as quoted text, while Nothing and DBNull give an empty string rather than a
    ''' quoted one.
    ''' </summary>
    Shared Function SQLString(ByVal aValor As Object) As String
        'if aValor is DBNull or NULL, then return empty string
        If (IsNothing(aValor)) OrElse (aValor Is DBNull.Value) Then Return ""
        Return "'" & aValor.ToString.Replace("'", "''") & "'"

    End Function

    ''' <summary>
    ''' The overload is chosen by the type of DefaultValue; the value itself is returned only when
    ''' it is neither Nothing nor DBNull.
    ''' </summary>
    Shared Function IsNull(ByVal Value As Object, ByVal DefaultValue As String) As String
        If Value Is Nothing Then Return DefaultValue.ToString()
        If Global.Microsoft.VisualBasic.IsDBNull(Value) Then Return DefaultValue.ToString()
        Return Value.ToString()
    End Function

    Shared Function IsNull(ByVal Value As Object, ByVal DefaultValue As Integer) As Integer
        If Value Is Nothing Then Return DefaultValue
        If Global.Microsoft.VisualBasic.IsDBNull(Value) Then Return DefaultValue
        ' CType throws on values that cannot become an Integer, such as non-numeric text, and
        ' rounds a Double to even, so 2.5 becomes 2.
        Return CType(Value, Integer)
    End Function

    Shared Function IsNull(ByVal Value As Object, ByVal DefaultValue As Double) As Double
        If Value Is Nothing Then Return DefaultValue
        If Global.Microsoft.VisualBasic.IsDBNull(Value) Then Return DefaultValue
        Return CType(Value, Double)
    End Function

#Region "Metodos Comunicacion Jave   GDI"

    ''' <summary>
    ''' Zips one existing file and returns the zip path in aNombreZip. C:\data\report.v1.xml takes
    ''' the name before its first dot, "report", is copied into C:\data\FACE_tempreport, and is
    ''' zipped to C:\data\report.zip. Any earlier temp folder or zip of that name is deleted first.
    ''' </summary>
    Shared Function ComprimirFichero(ByVal aNombreFicheroOrigen As String, ByRef aNombreZip As String, ByRef aError As String) As Boolean
        Try
            Dim Tempruta As String = aNombreFicheroOrigen
            If IO.File.Exists(Tempruta) Then
                Dim TempArchivo As String = Tempruta.Substring(Tempruta.LastIndexOf("\") + 1, Tempruta.Length - Tempruta.LastIndexOf("\") - 1)
                Dim dir_tempDirectory As String
                Dim zipFileName As String
                Dim dir_ZipDirectory As String
                ' A name without a dot makes IndexOf return -1, so Substring throws and the outer
                ' Catch returns False. A path ending in "\" gives an empty name, skips this block
                ' and ends the function returning False with aError untouched.
                If TempArchivo.Length > 0 Then
                    dir_tempDirectory = TempArchivo.Substring(0, TempArchivo.IndexOf("."))
                    zipFileName = dir_tempDirectory + ".zip"
                    dir_tempDirectory = Tempruta.Substring(0, Tempruta.LastIndexOf("\")) + "\FACE_temp" + dir_tempDirectory
                    If (IO.File.Exists(dir_tempDirectory & "\" & TempArchivo)) Then
                        IO.File.Delete(dir_tempDirectory & "\" & TempArchivo)

                    End If

                    If (IO.Directory.Exists(dir_tempDirectory)) Then
                        IO.Directory.Delete(dir_tempDirectory, True)
                    End If

                    IO.Directory.CreateDirectory(dir_tempDirectory)
                    System.IO.File.Copy(Tempruta, dir_tempDirectory & "\" & TempArchivo)
                    dir_ZipDirectory = Tempruta.Substring(0, Tempruta.LastIndexOf("\"))
                    If dir_ZipDirectory.EndsWith("\") Then
                        dir_ZipDirectory = dir_ZipDirectory & zipFileName
                    Else
                        dir_ZipDirectory = dir_ZipDirectory & "\" & zipFileName
                    End If

                    If (IO.File.Exists(dir_ZipDirectory)) Then
                        IO.File.Delete(dir_ZipDirectory)
                    End If

                    Try
                        ' This overload stores the folder's contents without the folder itself, so
                        ' the file sits at the archive root; the temp folder is deleted only when
                        ' zipping succeeds.
                        System.IO.Compression.ZipFile.CreateFromDirectory(dir_tempDirectory, dir_ZipDirectory)
                        If (IO.Directory.Exists(dir_tempDirectory)) Then
                            IO.Directory.Delete(dir_tempDirectory, True)
                        End If

                        aNombreZip = dir_ZipDirectory

                    Catch ex As Exception
                        aError = (ex.ToString)
                        Return False

                    End Try

                    Return True

                End If

            Else
                aError = "Error.La ruta (" & Tempruta & ") dle fichero a comprimir no existe"
                Return False

            End If

        Catch ex As Exception
            aError = (ex.ToString)
            Return False

        End Try


    End Function

    ''' <summary>
    ''' Gathers every existing file named in the RutaFisica column, plus aNombreFicheroOrigen, into
    ''' one folder FACE_temp followed by aIdDocObjeto. It zips that folder as aIdDocObjeto.zip
    ''' beside it, deletes the folder and returns the zip path in aNombreZip.
    ''' </summary>
    Shared Function ComprimirFicheros(ByVal aDTable As DataTable, ByVal aIdDocObjeto As Integer, ByVal aNombreFicheroOrigen As String, ByRef aNombreZip As String, ByRef aError As String) As Boolean
        Try
            Dim Tempruta As String = ""
            Dim TempArchivo As String
            Dim dir_tempDirectory As String = ""
            Dim zipFileName As String = ""
            Dim dir_ZipDirectory As String

            For Each dr As DataRow In aDTable.Rows
                Tempruta = dr("RutaFisica")
                If IO.File.Exists(Tempruta) Then
                    TempArchivo = Tempruta.Substring(Tempruta.LastIndexOf("\") + 1, Tempruta.Length - Tempruta.LastIndexOf("\") - 1)
                    If TempArchivo.Length > 0 Then

                        ' The folder is placed beside the first existing row file. zipFileName
                        ' acts as a first-copy flag: while it is empty the folder is wiped, so
                        ' leftovers from an earlier run are cleared once and files copied in this
                        ' call are kept.
                        If dir_tempDirectory.Length = 0 Then dir_tempDirectory = Tempruta.Substring(0, Tempruta.LastIndexOf("\")) + "\FACE_temp" & aIdDocObjeto
                        If (IO.Directory.Exists(dir_tempDirectory) AndAlso zipFileName.Length = 0) Then
                            IO.Directory.Delete(dir_tempDirectory, True)
                        End If
                        If zipFileName.Length = 0 Then zipFileName = aIdDocObjeto & ".zip"


                        IO.Directory.CreateDirectory(dir_tempDirectory)
                        ' File.Copy does not overwrite, so two rows with the same file name make
                        ' it throw and the method returns False.
                        System.IO.File.Copy(Tempruta, dir_tempDirectory & "\" & TempArchivo)
                    End If
                End If
            Next

            If IO.File.Exists(aNombreFicheroOrigen) Then
                ' Tempruta still holds the last row's path even when that file was missing, so
                ' then the folder goes in that row's directory; only an empty table lets
                ' aNombreFicheroOrigen's directory decide.
                If Tempruta.Length = 0 Then Tempruta = aNombreFicheroOrigen
                TempArchivo = aNombreFicheroOrigen.Substring(aNombreFicheroOrigen.LastIndexOf("\") + 1, aNombreFicheroOrigen.Length - aNombreFicheroOrigen.LastIndexOf("\") - 1)
                If TempArchivo.Length > 0 Then

                    If dir_tempDirectory.Length = 0 Then dir_tempDirectory = Tempruta.Substring(0, Tempruta.LastIndexOf("\")) + "\FACE_temp" & aIdDocObjeto
                    ' A row file with the same name as aNombreFicheroOrigen is deleted so the
                    ' origin file takes its place in the archive.
                    If (IO.File.Exists(dir_tempDirectory & "\" & TempArchivo)) Then
                        IO.File.Delete(dir_tempDirectory & "\" & TempArchivo)

                    End If
                    If (IO.Directory.Exists(dir_tempDirectory) AndAlso zipFileName.Length = 0) Then
                        IO.Directory.Delete(dir_tempDirectory, True)
                    End If
                    If zipFileName.Length = 0 Then zipFileName = aIdDocObjeto & ".zip"

                    IO.Directory.CreateDirectory(dir_tempDirectory)
                    System.IO.File.Copy(aNombreFicheroOrigen, dir_tempDirectory & "\" & TempArchivo)

                End If
            End If


            ' The zip goes beside the temporary folder that holds the files.
            dir_ZipDirectory = dir_tempDirectory.Substring(0, dir_tempDirectory.LastIndexOf("\"))
            ' If no file existed at all, dir_tempDirectory is still empty, LastIndexOf returns -1
            ' and Substring throws, so the outer Catch returns False.
            If dir_ZipDirectory.EndsWith("\") Then
                dir_ZipDirectory = dir_ZipDirectory & zipFileName
            Else
                dir_ZipDirectory = dir_ZipDirectory & "\" & zipFileName
            End If

            If (IO.File.Exists(dir_ZipDirectory)) Then
                IO.File.Delete(dir_ZipDirectory)
            End If

            Try
                System.IO.Compression.ZipFile.CreateFromDirectory(dir_tempDirectory, dir_ZipDirectory)
                If (IO.Directory.Exists(dir_tempDirectory)) Then
                    IO.Directory.Delete(dir_tempDirectory, True)
                End If

                aNombreZip = dir_ZipDirectory
            Catch ex As Exception
                aError = (ex.ToString)
                Return False

            End Try
            Return True

        Catch ex As Exception
            aError = (ex.ToString)
            Return False

        End Try
    End Function

#End Region

End Class

''' <summary>
''' Behaves as a typed enumeration of HTTP content types: the private constructor allows new values
''' only inside the class, and callers use the shared instances and ToString to get the MIME string.
''' </summary>
Public Class TipoEncabezado

    Private Key As String

    'Agrupamiento de tipo texto
    Public Shared ReadOnly XML As TipoEncabezado = New TipoEncabezado("application/xml")
    Public Shared ReadOnly JSON As TipoEncabezado = New TipoEncabezado("application/json")
    ''' <summary>
    ''' XmlImportado maps to the generic binary type application/octet-stream, not to an XML type.
    ''' </summary>
    Public Shared ReadOnly XmlImportado As TipoEncabezado = New TipoEncabezado("application/octet-stream")
    Public Shared ReadOnly Fichero As TipoEncabezado = New TipoEncabezado("multipart/form-data")

    Private Sub New(ByVal aKey As String)
        Me.Key = aKey

    End Sub

    ''' <summary>
    ''' Devuelve el tipo de contenido
    ''' </summary>
    ''' <returns></returns>
    Public Overrides Function ToString() As String
        Return Key
    End Function

End Class
