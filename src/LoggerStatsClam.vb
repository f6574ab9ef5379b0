''' <summary>
''' Five independent tallies that start at zero and only grow until Reset.
''' </summary>
Public Class LoggerStatsClam

    ''' <summary>
    ''' Counts are Doubles, exact up to 2^53 (9,007,199,254,740,992); beyond that, adding 1 no
    ''' longer changes the value.
    ''' </summary>
    Private totalChecks As Double = 0
    Private totalScan As Double = 0
    Private normalChecks As Double = 0
    Private virusChecks As Double = 0
    Private totalError As Double = 0

    Sub UnknownThreatFound()
        totalChecks += 1
    End Sub
    Sub RootKitFound()
        totalScan += 1
    End Sub
    Sub PolicyWarningFound()
        normalChecks += 1
    End Sub
    Sub VirusFound()
        virusChecks += 1
    End Sub
    Sub SpywareFound()
        totalError += 1
    End Sub

    ''' <summary>
    ''' Nothing ties the totals together, so normal plus virus need not equal scans.
    ''' </summary>
    Sub Reset()
        totalChecks = 0
        totalScan = 0
        normalChecks = 0
        virusChecks = 0
        totalError = 0
    End Sub

    ReadOnly Property ScanStatsRead As Double
        Get
            Return totalChecks
        End Get
    End Property
    ReadOnly Property ScanStatsFiles As Double
        Get
            Return totalScan
        End Get
    End Property
    ReadOnly Property ScanStatsScanned As Double
        Get
            Return normalChecks
        End Get
    End Property
    ReadOnly Property ScanStatsVirus As Double
        Get
            Return virusChecks
        End Get
    End Property
    ReadOnly Property ScanStatsDeleted As Double
        Get
            Return totalError
        End Get
    End Property

End Class
