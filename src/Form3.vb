''' <summary>
''' Holds in TextBox4 the inner elements of the DSA public key that Module3.UserCheck checks a
''' registration against. Its private half was thrown away when the key was made.
''' </summary>
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Form3
    Inherits System.Windows.Forms.Form

    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me.TextBox4 = New System.Windows.Forms.TextBox
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Text = "<P>2KGpZL47tEhTljPVn9EUH0I+OitaGlMlkum9IPGRJJ0JvF7TRZSthxXwOcKbYKsVWIqDzLwa77bm2VRjlKbQaE4oAuqCGUlPbG9BVzYiMbNU5itp0yzw7Vge86s3PGPVjulR48nkdEuUuh8ip5zYXQBWEbW/9YD6RfXudiPY5tM=</P><Q>9gh23BZ/ulBe1iiBEoAKu7l3u60=</Q><G>orofm1osoSb1bMYJTyeAumwmJ5FNx6fNJOSqDYWAdFyOeW42GLujF+rAKHHnJ+affgP3A4ntHvWekaP4Wg8l3vIZUTJJkLvlaVvXv9XnXOIOShN720LL9TYjbYghZw/QW9pKu4vMXeB2pWO1m9LTNwMCKETE9mRofVruRX7ORGQ=</G><Y>B877osysGRWIgommaXiMFxHwQWE+Rm3x+GyQwNcPdpZuXVu1bCsJHhM/EkGkejRaX7Ppi2maUnbvKrsyvv1cgLVhwmIrZTLBEjqplIuZmsUPP3VaXxVROVehAYD8dO0ujclzia5Z9rHv/v/MJ9ThLkZT/Xa1/9Kizo6NubKoP7U=</Y><J>4WhITamt1TrxyA2COTTO2GoD38wL3wM17WTtphKMVoVNXx8NlZu9pqkXyTv45Ts2LiK6X4drtGijzashqLtQb9JRNaXM+VQghHiUy4Cf5A9pkeknjZ51JtssGA72EnmD0JdDB0u1d1fbYhxa</J><Seed>8uefIIN5KrRjvTGT5jU5OwIpCP4=</Seed><PgenCounter>BBk=</PgenCounter>"
        Me.Controls.Add(Me.TextBox4)
        Me.Name = "Form3"
    End Sub
End Class
