''' <summary>
''' Tells the user that the taxpayer's address is not ratified and offers the agency's ratification
''' page. OK means go to the page, with the access chosen in TipoAcceso; Cancel means do not.
''' </summary>
Public Class AvisoRatDom
    Private msContribuyente As String
    Private mbPre As Boolean

    Public WriteOnly Property Contribuyente As String
        Set(value As String)
            msContribuyente = value
        End Set
    End Property

    Public WriteOnly Property Preproduccion As Boolean
        Set(value As Boolean)
            mbPre = value
        End Set
    End Property

    Public ReadOnly Property TipoAcceso As String
        Get
            Return If(rbCertificado.Checked, "CERTIFICADO", "REFERENCIA")
        End Get
    End Property

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

    Private Sub btnIrSede_Click(sender As Object, e As EventArgs) Handles btnIrSede.Click
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub AvisoRatDom_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblContribuyente.Text = msContribuyente
        lblPreproduccion.Visible = mbPre
    End Sub
End Class
