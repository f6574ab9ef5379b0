' Validates a candidate password and builds one text from string-table messages, one for each rule
' it breaks. Thresholds, loop bounds and flags come from ResourceBlob integers, and all messages
' and search patterns come from StringTable, so the behaviour depends on those resources. Option
' Compare Text makes the = comparisons and every InStr call here case-insensitive. The
' alphabet-sequence, ending and pattern checks run only when the message built by the basic checks
' doesn't equal one particular string-table entry.
Option Compare Text

Imports System.Collections.Specialized ' Para el acceso a app.config
Imports System.Configuration ' Para el acceso a app.config
Imports System.Data.OleDb ' Para acceder a Access
Imports System.Data.SqlClient ' Para acceder a SQL
Imports System.DirectoryServices.AccountManagement
Imports System.Management
Imports System.Reflection
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Script.Serialization ' Para JSON
Imports Singletons

Partial Public Module Funciones


    ' La siguiente función comprueba si la contraseña cumple las especificaciones de seguridad y devuelve los motivos por los que no las cumple
    Public Function CheckPassDbAccountsSecType(ByVal pass As String) As String
        ' Letters in order, including Ñ and Ç. A password slice found inside this string has its
        ' letters consecutive in this order, and under text comparison lowercase slices match too.
        Dim uppercase As String = "ABCDEFGHIJKLMNÑOPQRSTUVWXYZÇ"
        ' The counter and flag start from resource values; the loop below may add to the counter
        ' and overwrite the flag.
        Dim errorsnum As Integer = ResourceBlob.ReadInt32(568)
        Dim lengthok As Boolean = ResourceBlob.ReadInt32(572) <> 0
        Dim errormsg As String = String.Empty
        ' Each failed basic check appends its own message, so several can build up in one result.
        If Len(pass) < ResourceBlob.ReadInt32(576) Then errormsg = errormsg & StringTable.GetString(75)
        ' Char.IsUpper is Unicode-aware, so accented capitals count here even when they are not in
        ' the alphabet string above.
        If Not pass.Any(AddressOf Char.IsUpper) Then errormsg = errormsg & StringTable.GetString(1439)
        If Not pass.Any(AddressOf Char.IsLower) Then errormsg = errormsg & StringTable.GetString(1442)
        If Not pass.Any(AddressOf Char.IsDigit) Then errormsg = errormsg & StringTable.GetString(1445)
        ' A match swaps in a different message and skips every remaining check.
        If errormsg = StringTable.GetString(1448) Then
            errormsg = StringTable.GetString(1453)
        Else
            ' Bounds, step and slice length all come from resources. Each slice found in the
            ' alphabet adds to the counter and resets the flag, so several hits raise the count
            ' but always leave the flag at the same value.
            For i = ResourceBlob.ReadInt32(588) To Len(pass) - ResourceBlob.ReadInt32(584) Step ResourceBlob.ReadInt32(616)
                If InStr(ResourceBlob.ReadInt32(592), uppercase, Mid(pass, i, ResourceBlob.ReadInt32(596))) > ResourceBlob.ReadInt32(604) Then
                    errorsnum = errorsnum + ResourceBlob.ReadInt32(608) ' se hallan caracteres consecutivos
                    lengthok = ResourceBlob.ReadInt32(612) <> 0
                End If
            Next
            If lengthok Then
                ' The ending check runs only when the flag is still set and the counter equals a
                ' resource value. It compares slices taken a resource-given distance before the
                ' end with two string-table entries.
                If errorsnum = ResourceBlob.ReadInt32(620) Then
                    If Mid(pass, Len(pass) - ResourceBlob.ReadInt32(624), ResourceBlob.ReadInt32(628)) = StringTable.GetString(1460) OrElse Mid(pass, Len(pass) - ResourceBlob.ReadInt32(636), ResourceBlob.ReadInt32(640)) = StringTable.GetString(72) Then
                        errormsg = errormsg & StringTable.GetString(1463)
                    End If
                End If
            Else
                ' Reached once any alphabet hit has overwritten the flag with a zero value.
                errormsg = errormsg & StringTable.GetString(1466)
            End If
            ' Patterns are tried in order, and the first one found appends the shared message, so
            ' that message is added at most once however many patterns occur. The later branches
            ' search LCase(pass).
            If InStr(ResourceBlob.ReadInt32(648), pass, StringTable.GetString(1469)) > ResourceBlob.ReadInt32(656) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(660), pass, StringTable.GetString(1479)) > ResourceBlob.ReadInt32(668) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(672), pass, StringTable.GetString(1486)) > ResourceBlob.ReadInt32(680) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(684), pass, StringTable.GetString(1495)) > ResourceBlob.ReadInt32(692) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(696), LCase(pass), StringTable.GetString(1504)) > ResourceBlob.ReadInt32(704) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(708), LCase(pass), StringTable.GetString(1513)) > ResourceBlob.ReadInt32(716) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(720), LCase(pass), StringTable.GetString(1522)) > ResourceBlob.ReadInt32(728) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(732), LCase(pass), StringTable.GetString(1531)) > ResourceBlob.ReadInt32(740) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(744), LCase(pass), StringTable.GetString(1540)) > ResourceBlob.ReadInt32(752) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(756), LCase(pass), StringTable.GetString(1549)) > ResourceBlob.ReadInt32(764) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(768), LCase(pass), StringTable.GetString(1560)) > ResourceBlob.ReadInt32(776) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(780), LCase(pass), StringTable.GetString(1573)) > ResourceBlob.ReadInt32(788) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(792), LCase(pass), StringTable.GetString(1582)) > ResourceBlob.ReadInt32(800) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(804), LCase(pass), StringTable.GetString(1589)) > ResourceBlob.ReadInt32(812) Then
                errormsg = errormsg & StringTable.GetString(1476)
            ElseIf InStr(ResourceBlob.ReadInt32(816), LCase(pass), StringTable.GetString(1596)) > ResourceBlob.ReadInt32(824) Then
                errormsg = errormsg & StringTable.GetString(1476)
            End If
            ' A result that is still empty after every check is replaced by a final string-table
            ' message.
            If String.IsNullOrEmpty(errormsg) Then errormsg = StringTable.GetString(1603)
        End If

        Return errormsg
    End Function

End Module
