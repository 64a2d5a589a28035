' Stand-in replacement for Aspose.Cells built on ClosedXML. The vendor's product needs a paid
' licence, so this library keeps only the members the project calls and hands the work to ClosedXML.

Namespace Aspose.Cells

    ''' <summary>
    ''' The licence check of the replacement. No licence is ever accepted, so the library always
    ''' runs unlicensed and every saved workbook gets an "Evaluation Warning" worksheet.
    ''' </summary>
    Public Class License

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Accepts the call and leaves the library unlicensed. No file is read or made, and
        ''' nothing is thrown, whatever the name.
        ''' </summary>
        Public Sub SetLicense(name As String)
            ' Deliberately empty: the replacement has no licence to apply.
        End Sub

        ''' <summary>Always False: see SetLicense.</summary>
        Friend Shared ReadOnly Property IsLicensed As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
