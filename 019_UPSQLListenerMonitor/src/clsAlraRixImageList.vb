Option Strict On

''' <summary>
''' Wraps one ImageList whose image positions are fixed by the order of the Add calls in New, so
''' screens can bind controls to ImageListControl and pick images by HTImageListIndexes.
''' </summary>
Public Class clsAlraRixImageList
    Public ImageListControl As New ImageList
    ''' <summary>
    ''' Clear empties the list and swallows any error. Afterwards IDX still returns the same
    ''' numbers, but they point at no image until the list is filled again.
    ''' </summary>
    Public Sub Clear()
        Try
            ImageListControl.Images.Clear()
        Catch ex As Exception
            'do nothing
        End Try
    End Sub
    ''' <summary>
    ''' The Add order is the contract: each image's position must equal its enum value. For example,
    ''' the 41st Add lands at index 40, which matches IMAGELIST_QUESTIONMARK. Inserting, removing or
    ''' reordering a line shifts every later index unless HTImageListIndexes is changed to match.
    ''' </summary>
    Public Sub New()

        With Me.ImageListControl
            .Images.Add("IMAGELIST_BALLS", My.Resources.Resources.IMAGELIST_BALLS) 'Assign an index value of 0
            .Images.Add("IMAGELIST_COPY", My.Resources.Resources.IMAGELIST_COPY) 'Assign an index value of 1
            .Images.Add("IMAGELIST_DATABASE", My.Resources.Resources.IMAGELIST_DATABASE) 'Assign an index value of 2
            .Images.Add("IMAGELIST_DATASOURCE", My.Resources.Resources.IMAGELIST_DATASOURCE) 'Assign an index value of 3
            .Images.Add("IMAGELIST_DESTINATION", My.Resources.Resources.IMAGELIST_DESTINATION) 'Assign an index value of 4
            .Images.Add("IMAGELIST_EXIT", My.Resources.Resources.IMAGELIST_EXIT) 'Assign an index value of 5
            .Images.Add("IMAGELIST_FOLDERPLUS", My.Resources.Resources.IMAGELIST_FOLDERPLUS) 'Assign an index value of 6
            .Images.Add("IMAGELIST_HOME", My.Resources.Resources.IMAGELIST_HOME) 'Assign an index value of 7
            ' The key here is "IMAGELIST_INFO32" while the enum member is IMAGELIST_INFO, so a
            ' lookup by key must use this string rather than the enum name.
            .Images.Add("IMAGELIST_INFO32", My.Resources.Resources.IMAGELIST_INFO32) 'Assign an index value of 8
            .Images.Add("IMAGELIST_LIGHTNING", My.Resources.Resources.IMAGELIST_LIGHTNING) 'Assign an index value of 9
            .Images.Add("IMAGELIST_LISTENER", My.Resources.Resources.IMAGELIST_LISTENER) 'Assign an index value of 10
            .Images.Add("IMAGELIST_MAGICWAND", My.Resources.Resources.IMAGELIST_MAGICWAND) 'Assign an index value of 11
            .Images.Add("IMAGELIST_NOTEPAD", My.Resources.Resources.IMAGELIST_NOTEPAD) 'Assign an index value of 12
            .Images.Add("IMAGELIST_OPENFOLDER", My.Resources.Resources.IMAGELIST_OPENFOLDER) 'Assign an index value of 13
            .Images.Add("IMAGELIST_POSTOFFICE", My.Resources.Resources.IMAGELIST_POSTOFFICE) 'Assign an index value of 14
            .Images.Add("IMAGELIST_PRINT", My.Resources.Resources.IMAGELIST_PRINT) 'Assign an index value of 15
            .Images.Add("IMAGELIST_REFRESH", My.Resources.Resources.IMAGELIST_REFRESH) 'Assign an index value of 16
            .Images.Add("IMAGELIST_RELOAD", My.Resources.Resources.IMAGELIST_RELOAD) 'Assign an index value of 17
            .Images.Add("IMAGELIST_ROUTER", My.Resources.Resources.IMAGELIST_ROUTER) 'Assign an index value of 18
            .Images.Add("IMAGELIST_RUBBISH", My.Resources.Resources.IMAGELIST_RUBBISH) 'Assign an index value of 19
            .Images.Add("IMAGELIST_SATELLITE", My.Resources.Resources.IMAGELIST_SATELLITE) 'Assign an index value of 20
            .Images.Add("IMAGELIST_SEARCH", My.Resources.Resources.IMAGELIST_SEARCH) 'Assign an index value of 21
            .Images.Add("IMAGELIST_SERVICE", My.Resources.Resources.IMAGELIST_SERVICE) 'Assign an index value of 22
            .Images.Add("IMAGELIST_TRANSFORM", My.Resources.Resources.IMAGELIST_TRANSFORM) 'Assign an index value of 23
            .Images.Add("IMAGELIST_UTILITYDOC", My.Resources.Resources.IMAGELIST_UTILITYDOC) 'Assign an index value of 24
            .Images.Add("IMAGELIST_WORLDJACK", My.Resources.Resources.IMAGELIST_WORLDJACK) 'Assign an index value of 25
            .Images.Add("IMAGELIST_SAVEALL", My.Resources.Resources.IMAGELIST_SAVEALL) 'Assign an index value of 26
            .Images.Add("IMAGELIST_BLUEBULLET", My.Resources.Resources.IMAGELIST_BLUEBULLET) 'Assign an index value of 27
            .Images.Add("IMAGELIST_GREENBULLET", My.Resources.Resources.IMAGELIST_GREENBULLET) 'Assign an index value of 28
            .Images.Add("IMAGELIST_GREYBULLET", My.Resources.Resources.IMAGELIST_GREYBULLET) 'Assign an index value of 29
            .Images.Add("IMAGELIST_REDBULLET", My.Resources.Resources.IMAGELIST_REDBULLET) 'Assign an index value of 30
            .Images.Add("IMAGELIST_RSSYELLOW", My.Resources.Resources.IMAGELIST_RSSYELLOW) 'Assign an index value of 31
            .Images.Add("IMAGELIST_RSSBLUE", My.Resources.Resources.IMAGELIST_RSSBLUE) 'Assign an index value of 32
            .Images.Add("IMAGELIST_RSSGREEN", My.Resources.Resources.IMAGELIST_RSSGREEN) 'Assign an index value of 33
            .Images.Add("IMAGELIST_RSSRED", My.Resources.Resources.IMAGELIST_RSSRED) 'Assign an index value of 34
            .Images.Add("IMAGELIST_RSSGREY", My.Resources.Resources.IMAGELIST_RSSGREY) 'Assign an index value of 35
            .Images.Add("IMAGELIST_HELP", My.Resources.Resources.IMAGELIST_HELP) 'Assign an index value of 36
            .Images.Add("IMAGELIST_WARNING", My.Resources.Resources.IMAGELIST_WARNING) 'Assign an index value of 37
            .Images.Add("IMAGELIST_HAND", My.Resources.Resources.IMAGELIST_HAND) 'Assign an index value of 38
            .Images.Add("IMAGELIST_VISUALSTUDIO", My.Resources.Resources.IMAGELIST_VISUALSTUDIO) 'Assign an index value of 39
            ' The key and enum member are IMAGELIST_QUESTIONMARK, but the image comes from the
            ' Help1_16 resource.
            .Images.Add("IMAGELIST_QUESTIONMARK", My.Resources.Resources.Help1_16) 'Assign an index value of 40
        End With
    End Sub
    ''' <summary>
    ''' Values must run consecutively from 0 in the same order as the Add calls in New.
    ''' </summary>
    Public Enum HTImageListIndexes
        IMAGELIST_BALLS = 0
        IMAGELIST_COPY = 1
        IMAGELIST_DATABASE = 2
        IMAGELIST_DATASOURCE = 3
        IMAGELIST_DESTINATION = 4
        IMAGELIST_EXIT = 5
        IMAGELIST_FOLDERPLUS = 6
        IMAGELIST_HOME = 7
        IMAGELIST_INFO = 8
        IMAGELIST_LIGHTNING = 9
        IMAGELIST_LISTENER = 10
        IMAGELIST_MAGICWAND = 11
        IMAGELIST_NOTEPAD = 12
        IMAGELIST_OPENFOLDER = 13
        IMAGELIST_POSTOFFICE = 14
        IMAGELIST_PRINT = 15
        IMAGELIST_REFRESH = 16
        IMAGELIST_RELOAD = 17
        IMAGELIST_ROUTER = 18
        IMAGELIST_RUBBISH = 19
        IMAGELIST_SATELLITE = 20
        IMAGELIST_SEARCH = 21
        IMAGELIST_SERVICE = 22
        IMAGELIST_TRANSFORM = 23
        IMAGELIST_UTILITYDOC = 24
        IMAGELIST_WORLDJACK = 25
        IMAGELIST_SAVEALL = 26
        IMAGELIST_BLUEBULLET = 27
        IMAGELIST_GREENBULLET = 28
        IMAGELIST_GREYBULLET = 29
        IMAGELIST_REDBULLET = 30
        IMAGELIST_RSSYELLOW = 31
        IMAGELIST_RSSBLUE = 32
        IMAGELIST_RSSGREEN = 33
        IMAGELIST_RSSRED = 34
        IMAGELIST_RSSGREY = 35
        IMAGELIST_HELP = 36
        IMAGELIST_WARNING = 37
        IMAGELIST_HAND = 38
        IMAGELIST_VISUALSTUDIO = 39
        IMAGELIST_QUESTIONMARK = 40
    End Enum
    ''' <summary>
    ''' As the default property, an instance can be indexed directly with an enum member. It returns
    ''' the member's numeric value without consulting the list, so the result is only meaningful
    ''' while all 41 images are loaded.
    ''' </summary>
    Default Property IDX(ByVal enIndex As HTImageListIndexes) As Integer
        Get
            Try
                Return enIndex
            Catch ex As Exception
                Return HTImageListIndexes.IMAGELIST_UTILITYDOC
            End Try
        End Get
        Set(ByVal value As Integer)

        End Set
    End Property

End Class
