''' <summary>
''' Autotest marks for signals and actions. IDLE is 0, so a new signal starts untested.
''' </summary>
Public Class Autotest

    Public Enum AUTOTEST_STATES
        IDLE
        CHECKED
        TEST_ERROR
    End Enum

End Class
