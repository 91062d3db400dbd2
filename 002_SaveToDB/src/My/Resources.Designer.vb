Imports System.Resources

Namespace My.Resources
''' <summary>
''' The add-in's resources, from My/Resources.resx: the placeholder pictures and the HTML
''' template of an exported table.
''' </summary>
Friend Module Resources

    Private _ResourceManager As ResourceManager

    ''' <summary>The resource manager of Resources.resx.</summary>
    Friend ReadOnly Property ResourceManager As ResourceManager
        Get
            If _ResourceManager Is Nothing Then
                _ResourceManager = New ResourceManager("My.Resources.Resources", GetType(Resources).Assembly)
            End If
            Return _ResourceManager
        End Get
    End Property

    Friend ReadOnly Property cmd As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(cmd)), Bitmap)
        End Get
    End Property

    Friend ReadOnly Property RealTimeToDB As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(RealTimeToDB)), Bitmap)
        End Get
    End Property

    Friend ReadOnly Property gConnectionManager As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(gConnectionManager)), Bitmap)
        End Get
    End Property

    Friend ReadOnly Property RealTimeToExcel As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(RealTimeToExcel)), Bitmap)
        End Get
    End Property

    Friend ReadOnly Property Logo_EN As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(Logo_EN)), Bitmap)
        End Get
    End Property

    Friend ReadOnly Property Logo_RU As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(Logo_RU)), Bitmap)
        End Get
    End Property

    Friend ReadOnly Property tableviews_logo_en As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(tableviews_logo_en)), Bitmap)
        End Get
    End Property

    Friend ReadOnly Property tableviews_logo_ru As Bitmap
        Get
            Return DirectCast(ResourceManager.GetObject(NameOf(tableviews_logo_ru)), Bitmap)
        End Get
    End Property

    ''' <summary>The HTML page an exported table is put in: {title} and {table} mark the title and the table.</summary>
    Friend ReadOnly Property table_template_default As String
        Get
            Return ResourceManager.GetString(NameOf(table_template_default))
        End Get
    End Property

End Module
End Namespace
