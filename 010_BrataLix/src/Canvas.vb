Imports Newtonsoft.Json

''' <summary>
''' One object of a badge side in the fabric.js canvas JSON that BadgeConverter writes and ParseSideObjects reads.
''' </summary>
MustInherit Class CanvasObject
    ''' <summary>
    ''' Each subclass constructor fixes Type, so the serialized "type" always matches the concrete
    ''' class: "rect", "image" or "textbox".
    ''' </summary>
    <JsonProperty("type")>
    Friend ReadOnly Property Type As String

    ''' <summary>
    ''' Protected, so only the subclasses below can create an object and choose its type string.
    ''' </summary>
    Protected Sub New(type As String)
        Me.Type = type
    End Sub

    <JsonProperty("name")>
    Friend Property Name As String
    <JsonProperty("left")>
    Friend Property Left As Double
    <JsonProperty("top")>
    Friend Property Top As Double
    <JsonProperty("width")>
    Friend Property Width As Double
    <JsonProperty("height")>
    Friend Property Height As Double
    ''' <summary>
    ''' Defaults to 1, fully opaque, so an object that never sets Opacity is still drawn.
    ''' </summary>
    <JsonProperty("opacity")>
    Friend Property Opacity As Double = 1
    <JsonProperty("fill")>
    Friend Property Fill As String
    <JsonProperty("angle")>
    Friend Property Angle As Double
    ''' <summary>
    ''' These default to empty strings rather than Nothing, so the JSON gets "" instead of null.
    ''' </summary>
    <JsonProperty("dataLink")>
    Friend Property DataLink As String = String.Empty
    <JsonProperty("backgroundColor")>
    Friend Property BackgroundColor As String = String.Empty
End Class

''' <summary>
''' Adds no fields and only fixes the type to "rect".
''' </summary>
Class CanavsRect
    Inherits CanvasObject
    Friend Sub New()
        MyBase.New("rect")
    End Sub
End Class

Class CanvasImage
    Inherits CanvasObject
    Friend Sub New()
        MyBase.New("image")
    End Sub
    <JsonProperty("id")>
    Friend Property Id As String
    <JsonProperty("src")>
    Friend Property Src As String = String.Empty
    ''' <summary>
    ''' fabric.js draws an image at width times scale, so width 200 with ScaleX 0.5 shows 100 wide.
    ''' The default of 1 keeps the stored size.
    ''' </summary>
    <JsonProperty("scaleX")>
    Friend Property ScaleX As Double = 1
    <JsonProperty("scaleY")>
    Friend Property ScaleY As Double = 1
End Class

Class CanvasTextbox
    Inherits CanvasObject
    Friend Sub New()
        MyBase.New("textbox")
    End Sub
    <JsonProperty("text")>
    Friend Property Text As String
    <JsonProperty("textAlign")>
    Friend Property TextAlign As String = "left"
    <JsonProperty("fontFamily")>
    Friend Property FontFamily As String
    <JsonProperty("fontWeight")>
    Friend Property FontWeight As String = "Normal"
    <JsonProperty("fontSize")>
    Friend Property FontSize As Double
    <JsonProperty("underline")>
    Friend Property Underline As Boolean
    <JsonProperty("barcode")>
    Friend Property Barcode As String = "0"
    <JsonProperty("strokeWidth")>
    Friend Property StrokeWidth As Double = 1
    <JsonProperty("centeredRotation")>
    Friend Property CenteredRotation As Boolean
    ''' <summary>
    ''' With origin "left"/"top", Left and Top give the textbox's top-left corner.
    ''' </summary>
    <JsonProperty("originX")>
    Friend Property OriginX As String = "left"
    <JsonProperty("originY")>
    Friend Property OriginY As String = "top"
End Class
