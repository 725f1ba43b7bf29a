Namespace Cylaza.Mediware.CAS.Domain

    ''' <summary>A booking's new place and time, as PasteBooking hands it to TheaterBLL.RescheduleAppointment.</summary>
    Public Class TheatreBlockDTO
        Public Property TabCode As String
        Public Property ThCode As String
        Public Property BkFrom As Date
        Public Property BkTo As Date
        Public Property Remark As String
        Public Property UserCode As String
    End Class

End Namespace
