Namespace RFID.DalmeLix.L400

    ''' <summary>
    ''' Keys of the strings L400Comm keeps hidden. Only the keys are known here.
    ''' </summary>
    Friend Enum OBF_STR_002 As Integer
        STR_003 = 3
        STR_010 = 10
        STR_017 = 17
        STR_018 = 18
        STR_030 = 30
        STR_031 = 31
        STR_032 = 32
        STR_033 = 33
        STR_046 = 46
        STR_047 = 47
        STR_052 = 52
        STR_053 = 53
        STR_054 = 54
        STR_055 = 55
        STR_056 = 56
        STR_057 = 57
        STR_058 = 58
        STR_059 = 59
        STR_060 = 60
        STR_061 = 61
        STR_062 = 62
        STR_063 = 63
        STR_064 = 64
        STR_065 = 65
        STR_130 = 130
        STR_132 = 132
        STR_133 = 133
    End Enum

    ''' <summary>
    ''' Gives the text for a hidden-string key. The hidden texts are not decoded: each key
    ''' stands for itself, so the result is the key's own name (for example "STR_052").
    ''' </summary>
    Friend Module OBFUSCATE_002
        Friend Function Obf(ByVal Key As OBF_STR_002) As String
            Return Key.ToString()
        End Function
    End Module

End Namespace
