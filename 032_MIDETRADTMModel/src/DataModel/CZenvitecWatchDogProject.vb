Namespace DataModel

    ''' <summary>
    ''' The watch-dog project of the device database, which records the accesses to the device.
    ''' </summary>
    Public Class CZenvitecWatchDogProject

        ''' <summary>
        ''' The logging mode of the project, as a number of the device database: no logging, only
        ''' erroneous accesses, or every access.
        ''' </summary>
        Public Enum LoggingModes
            eDoNotLog = 0
            eLogErrors = 1
            eLogAll = 2
        End Enum

    End Class

End Namespace
