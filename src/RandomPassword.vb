Imports System.Security.Cryptography

''' <summary>
''' Random passwords and PIN codes from the character sets the arguments choose.
''' </summary>
Public Class RandomPassword

    ''' <summary>
    ''' A value of MinimumLength to MaximumLength characters drawn from the chosen sets, with no
    ''' character repeated next to itself when NoConsecutiveRepeats is set. Custom special
    ''' characters replace the default ones. The word-phrase and pattern arguments belong to
    ''' generator kinds this client does not offer ("P" is the plain kind) and are not read.
    ''' </summary>
    Public Shared Function Generate(ByVal IncludeNumbers As Boolean, ByVal IncludeUppercase As Boolean, ByVal MinimumLength As Integer, ByVal MaximumLength As Integer,
                                    ByVal IncludeLowercase As Boolean, ByVal IncludeSpecial As Boolean, ByVal NoConsecutiveRepeats As Boolean, ByVal IncludeBrackets As Boolean,
                                    ByVal IncludeSpaces As Boolean, ByVal UseWordPhrases As Boolean, ByVal CustomSpecialCharacters As String, ByVal UsePattern As Boolean,
                                    ByVal Pattern As String, ByVal MinimumWords As Integer, ByVal MaximumWords As Integer, ByVal GeneratorKind As String, ByVal CharacterKind As String) As String
        Dim characters As String = ""
        If IncludeNumbers Then characters &= "0123456789"
        If IncludeUppercase Then characters &= "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
        If IncludeLowercase Then characters &= "abcdefghijklmnopqrstuvwxyz"
        If IncludeSpecial Then characters &= If(CustomSpecialCharacters <> "", CustomSpecialCharacters, "!#$%&*@^~+-=?")
        If IncludeBrackets Then characters &= "()[]{}<>"
        If IncludeSpaces Then characters &= " "

        Using random As New RNGCryptoServiceProvider()
            Dim length As Integer = MinimumLength + NextIndex(random, MaximumLength - MinimumLength + 1)
            Dim result As New System.Text.StringBuilder()
            While result.Length < length
                Dim c As Char = characters(NextIndex(random, characters.Length))
                If NoConsecutiveRepeats AndAlso characters.Length > 1 AndAlso result.Length > 0 AndAlso result(result.Length - 1) = c Then Continue While
                result.Append(c)
            End While
            Return result.ToString()
        End Using
    End Function

    Private Shared Function NextIndex(ByVal random As RandomNumberGenerator, ByVal count As Integer) As Integer
        Dim bytes(3) As Byte
        random.GetBytes(bytes)
        Return CInt(BitConverter.ToUInt32(bytes, 0) Mod CUInt(count))
    End Function

End Class
