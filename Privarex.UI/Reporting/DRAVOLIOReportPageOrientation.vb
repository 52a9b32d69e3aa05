' The two orientations a report page can take; Portrait, at value zero, is what an unassigned
' field holds.
Namespace Reporting
    Friend Enum DRAVOLIOReportPageOrientation
        Portrait
        Landscape
    End Enum
End Namespace
