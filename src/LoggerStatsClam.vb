''' <summary>
''' Five independent tallies that start at zero and only grow until Reset.
''' </summary>
Public Class LoggerStatsClam

    ''' <summary>
    ''' Counts are Doubles, exact up to 2^53 (9,007,199,254,740,992); beyond that, adding 1 no
    ''' longer changes the value.
    ''' </summary>
    Private readCount As Double = 0
    Private filesCount As Double = 0
    Private scannedCount As Double = 0
    Private virusCount As Double = 0
    Private deletedCount As Double = 0

    Sub UnknownThreatFound()
        readCount += 1
    End Sub
    Sub RootKitFound()
        filesCount += 1
    End Sub
    Sub PolicyWarningFound()
        scannedCount += 1
    End Sub
    Sub VirusFound()
        virusCount += 1
    End Sub
    Sub SpywareFound()
        deletedCount += 1
    End Sub

    ''' <summary>
    ''' Nothing ties the totals together, so scanned plus virus need not equal files.
    ''' </summary>
    Sub Reset()
        readCount = 0
        filesCount = 0
        scannedCount = 0
        virusCount = 0
        deletedCount = 0
    End Sub

    ReadOnly Property ScanStatsRead As Double
        Get
            Return readCount
        End Get
    End Property
    ReadOnly Property ScanStatsFiles As Double
        Get
            Return filesCount
        End Get
    End Property
    ReadOnly Property ScanStatsScanned As Double
        Get
            Return scannedCount
        End Get
    End Property
    ReadOnly Property ScanStatsVirus As Double
        Get
            Return virusCount
        End Get
    End Property
    ReadOnly Property ScanStatsDeleted As Double
        Get
            Return deletedCount
        End Get
    End Property

End Class
