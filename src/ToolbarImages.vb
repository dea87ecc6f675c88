Namespace Global

    ''' <summary>
    ''' The toolbar art of the main and results windows. No art ships with the source: each image
    ''' is a blank 16x16 placeholder.
    ''' </summary>
    Friend Module ToolbarImages

        ''' <summary>
        ''' Each call builds a new 16x16 bitmap, so every read of any property below returns a
        ''' distinct object. Two buttons given the same image never share one instance, and nothing
        ''' is cached between reads.
        ''' </summary>
        Private Function Blank() As Bitmap
            Return New Bitmap(16, 16)
        End Function

        ''' <summary>
        ''' Every property in this module has the same body and differs only by its name. The
        ''' toolbar code therefore picks an image purely by which property it reads, and a new image
        ''' needs only one more property returning Blank().
        ''' </summary>
        Public ReadOnly Property table_insert As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property sql_join_left As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property regular_expression_delimiter As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property sql_join_inner As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property sqlfunction As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property check_boxes As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property script_go As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property script_red As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property script As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property table_select_row As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property table_row_insert As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property table_row_delete As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property table_excel As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property page_copy As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        Public ReadOnly Property cell_copy As Bitmap
            Get
                Return Blank()
            End Get
        End Property
        ''' <summary>
        ''' Like every other property here, this one allocates a new Bitmap on each read, so
        ''' repeated reads hand out separate objects rather than the one given before.
        ''' </summary>
        Public ReadOnly Property html_valid As Bitmap
            Get
                Return Blank()
            End Get
        End Property

    End Module

End Namespace
