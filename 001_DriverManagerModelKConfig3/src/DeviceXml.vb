' Describes a device for XmlSerializer: its ports, its panels, the controls on each panel
' (buttons, labels, knobs, LEDs, frames, check boxes and sliders), and device-level capability
' flags. Geometry and colours are kept in XmlIgnore'd System.Drawing fields and exposed through
' string properties, which are what the serializer reads and writes: "X,Y" or "W,H" pairs and
' "R,G,B" triples. Each string setter ignores text with the wrong number of comma-separated parts,
' which leaves the field at its previous value. The serializer builds each object through its
' default constructor first, so field initializers act as defaults when an attribute or element is
' absent.
Imports System.Drawing
Imports System.Xml.Serialization

''' <summary>
''' With no XmlRoot attribute, XmlSerializer names the root element after the class, so documents
''' start with a DeviceXml element.
''' </summary>
Public Class DeviceXml
    ''' <summary>
    ''' Each port is one element carrying only attributes. Id and Name are written as text exactly
    ''' as stored.
    ''' </summary>
    Public Class Port
        <XmlAttribute("Id")> _
        Public Id As Integer
        <XmlAttribute("Name")> _
        Public Name As String  'CTL, COM1, etc.
        <XmlAttribute("Type")> _
        Public Type As String  'TP, SL, Ext
    End Class
    ''' <summary>
    ''' Unlike the nested control classes, Panel writes PanelType, PanelSize and PanelPosition as
    ''' child elements, not attributes.
    ''' </summary>
    Public Class Panel
        Public PanelType As String
        <XmlIgnore> _
        Public _panelSize As System.Drawing.Size
        <XmlElement("PanelSize")> _
        Public Property PanelSize() As String
            Get
                Return _panelSize.Width & "," & _panelSize.Height
            End Get
            Set(ByVal value As String)
                ' Exactly two parts are needed: "800,480" sets 800 and 480, while "800" or an
                ' empty string changes nothing. A part that is not an integer makes the implicit
                ' String-to-Integer conversion throw InvalidCastException.
                Dim parts() As String = value.Split(","c)
                If parts.Length = 2 Then
                    _panelSize.Width = parts(0)
                    _panelSize.Height = parts(1)
                End If
            End Set
        End Property
        <XmlIgnore> _
        Public _panelPosition As Point
        <XmlElement("PanelPosition")> _
        Public Property PanelPosition() As String
            Get
                Return _panelPosition.X & "," & _panelPosition.Y
            End Get
            Set(ByVal value As String)
                Dim parts() As String = value.Split(","c)
                If parts.Length = 2 Then
                    _panelPosition.X = parts(0)
                    _panelPosition.Y = parts(1)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Formatting a Panel as text shows only its PanelType.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return PanelType
        End Function

        ''' <summary>
        ''' A title placed on the panel. Position and Size are attributes here, using the same
        ''' two-part format as the panel's own values.
        ''' </summary>
        Public Class PanelTitle
            <XmlAttribute("Name")> _
            Public Name As String = "Front Panel" ' Default name for OLD Sytle driver Xml.

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _size As System.Drawing.Size
            <XmlAttribute("Size")> _
            Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _size.Width = parts(0)
                        _size.Height = parts(1)
                    End If
                End Set
            End Property
        End Class
        ''' <summary>
        ''' XmlElement on an array writes each title as a sibling PanelTitle element directly under
        ''' Panel, with no wrapping element.
        ''' </summary>
        <XmlElement("PanelTitle")> Public _panelTitle() As PanelTitle
        ''' <summary>
        ''' One button on a panel. The layout strings follow the same "X,Y" and "W,H" rules as the
        ''' panel's.
        ''' </summary>
        Public Class Button
            <XmlAttribute("Id")> _
            Public Id As Integer

            <XmlAttribute("FixedLabel")> _
            Public FixedLabel As String = String.Empty

            <XmlAttribute("Group")> _
            Public [Group] As Integer

            <XmlAttribute("Lock")> _
            Public Lock As Integer = 0  '0=None, 1=SolidColor(align with Inputs property)

            ''' <summary>
            ''' When the attribute is missing, Configurable stays True and Switcher stays False
            ''' because of these initializers.
            ''' </summary>
            <XmlAttribute("Configurable")> _
            Public Configurable As Boolean = True
            <XmlAttribute("Switcher")> _
            Public Switcher As Boolean = False

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Gives "Button 7" for Id 7.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return "Button " & Id.ToString
            End Function

            <XmlIgnore> _
            Public _size As System.Drawing.Size
            <XmlAttribute("Size")> _
            Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _size.Width = parts(0)
                        _size.Height = parts(1)
                    End If
                End Set
            End Property
            <XmlAttribute("HasLabel")> _
            Public HasLabel As Boolean
            ''' <summary>
            ''' An Integer attribute rather than a Boolean, with 1 used when the attribute is
            ''' absent.
            ''' </summary>
            <XmlAttribute("RGBEn")> Public RGBEn As Integer = 1
        End Class
        ''' <summary>
        ''' A fixed text item. It has the same Id, FixedLabel, Lock and layout attributes as Button
        ''' but no group, switch or configuration flags.
        ''' </summary>
        Public Class Label
            <XmlAttribute("Id")> _
            Public Id As Integer
            <XmlAttribute("FixedLabel")> _
            Public FixedLabel As String = String.Empty

            <XmlAttribute("Lock")> _
            Public Lock As Integer = 0  '0=None, 1=SolidColor(align with Inputs property)

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _size As System.Drawing.Size
            <XmlAttribute("Size")> _
            Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _size.Width = parts(0)
                        _size.Height = parts(1)
                    End If
                End Set
            End Property

            Public Overrides Function ToString() As String
                Return "Label " & Id.ToString
            End Function

        End Class
        ''' <summary>
        ''' Nothing in this class checks that MinVal is less than or equal to MaxVal; both are taken
        ''' as read.
        ''' </summary>
        Public Class Knob
            <XmlAttribute("Id")> _
            Public Id As Integer

            <XmlAttribute("MinVal")> _
            Public MinVal As Integer

            <XmlAttribute("MaxVal")> _
            Public MaxVal As Integer

            <XmlAttribute("Name")> _
            Public Name As String = String.Empty

            <XmlAttribute("Configurable")> _
            Public Configurable As Boolean = False

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _size As System.Drawing.Size
            <XmlAttribute("Size")> _
            Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _size.Width = parts(0)
                        _size.Height = parts(1)
                    End If
                End Set
            End Property

        End Class
        ''' <summary>
        ''' A bordered rectangle with an optional label and a single colour.
        ''' </summary>
        Public Class Frame
            <XmlAttribute("Id")> _
            Public Id As Integer
            <XmlAttribute("Border")> _
            Public Border As Integer
            <XmlAttribute("Label")> _
            Public Label As String = String.Empty

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _size As System.Drawing.Size
            <XmlAttribute("Size")> _
            Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _size.Width = parts(0)
                        _size.Height = parts(1)
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Holds a packed ARGB integer as returned by Color.ToArgb, not separate components.
            ''' </summary>
            <XmlIgnore> _
            Public _color As Integer
            <XmlAttribute("Color")> _
            Public Property Color() As String
                Get
                    ' The alpha byte is dropped on output, so the default of 0 is written as
                    ' "0,0,0".
                    Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(_color)
                    Return c.R & "," & c.G & "," & c.B
                End Get
                Set(ByVal value As String)
                    ' Exactly three parts are required, and alpha is forced to 255. Example:
                    ' "255,0,0" becomes FromArgb(255,255,0,0), which gives -65536 (&HFFFF0000). A
                    ' component outside 0–255 makes FromArgb throw ArgumentException.
                    Dim parts() As String = value.Split(",")
                    If parts.Length = 3 Then
                        Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(255, CInt(parts(0)), CInt(parts(1)), CInt(parts(2)))
                        _color = c.ToArgb
                    End If
                End Set
            End Property

            Public Overrides Function ToString() As String
                Return "Frame " & Id.ToString
            End Function

        End Class
        ''' <summary>
        ''' An indicator tied by ParentId and ParentType to another item. It has two colours, each
        ''' stored and parsed the same way as Frame.Color.
        ''' </summary>
        Public Class Led
            <XmlAttribute("Id")> _
            Public Id As Integer

            <XmlAttribute("ParentId")> _
            Public ParentId As Integer

            <XmlAttribute("ParentType")> _
            Public ParentType As String

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _size As System.Drawing.Size
            <XmlAttribute("Size")> _
            Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _size.Width = parts(0)
                        _size.Height = parts(1)
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _enabledColor As Integer
            <XmlAttribute("EnabledColor")> _
            Public Property EnabledColor() As String
                Get
                    Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(_enabledColor)
                    Return c.R & "," & c.G & "," & c.B
                End Get
                Set(ByVal value As String)
                    ' Same three-part rule and forced alpha as Frame.Color; DisabledColor below
                    ' follows it too.
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 3 Then
                        Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(255, CInt(parts(0)), CInt(parts(1)), CInt(parts(2)))
                        _enabledColor = c.ToArgb
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _disabledColor As Integer
            <XmlAttribute("DisabledColor")> _
            Public Property DisabledColor() As String
                Get
                    Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(_disabledColor)
                    Return c.R & "," & c.G & "," & c.B
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 3 Then
                        Dim c As System.Drawing.Color = System.Drawing.Color.FromArgb(255, CInt(parts(0)), CInt(parts(1)), CInt(parts(2)))
                        _disabledColor = c.ToArgb
                    End If
                End Set
            End Property

        End Class
        ''' <summary>
        ''' Has a position but no size attribute.
        ''' </summary>
        Public Class CheckBox
            <XmlAttribute("Id")> _
            Public Id As Integer
            <XmlAttribute("Name")> _
            Public Name As String

            <XmlAttribute("Function")> _
            Public FunctionName As String

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property
        End Class
        ''' <summary>
        ''' Combines Knob's value range with a Lock setting; the range is likewise unchecked.
        ''' </summary>
        Public Class Slider
            <XmlAttribute("Id")> _
            Public Id As Integer
            <XmlAttribute("MinVal")> _
            Public MinVal As Integer
            <XmlAttribute("MaxVal")> _
            Public MaxVal As Integer
            <XmlAttribute("Name")> _
            Public Name As String
            <XmlAttribute("Function")> _
            Public FunctionName As String

            <XmlAttribute("Lock")> _
            Public Lock As Integer = 0  '0=None, 1=SolidColor(align with Inputs property)

            <XmlIgnore> _
            Public _position As Point
            <XmlAttribute("Position")> _
            Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _position.X = parts(0)
                        _position.Y = parts(1)
                    End If
                End Set
            End Property

            <XmlIgnore> _
            Public _size As System.Drawing.Size
            <XmlAttribute("Size")> _
            Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim parts() As String = value.Split(","c)
                    If parts.Length = 2 Then
                        _size.Width = parts(0)
                        _size.Height = parts(1)
                    End If
                End Set
            End Property
        End Class

        ''' <summary>
        ''' With default serializer settings, each array is written as a wrapping element named
        ''' after the field (for example Buttons) that holds one element per item, named after its
        ''' type (Button).
        ''' </summary>
        Public Buttons() As Button
        Public Labels() As Label
        Public Knobs() As Knob
        Public Leds() As Led
        Public Frames() As Frame
        Public CheckBoxes() As CheckBox
        Public Sliders() As Slider
    End Class

    ''' <summary>
    ''' These arrays use the same default wrapping, giving Ports/Port and Panels/Panel.
    ''' </summary>
    Public Ports() As Port
    Public Panels() As Panel

    ''' <summary>
    ''' The device-level fields become child elements of the root. Those with initializers keep them
    ''' when the element is absent; HasIRIn is an Integer, not a Boolean, and defaults to 0.
    ''' </summary>
    Public MasterSlaveType As Integer
    Public IconFileName As String
    Public PortsImageFileName As String
    Public Model As String

    Public DeviceMountingType As String 'Flat/Horizontal

    Public Protocol As Integer
    Public HasIRIn As Integer = 0
    Public HasAdvancedFeatures As Boolean = True 'Control of EQ, Delay, power-on-mute, etc
    Public HasExternalRAM As Boolean = False
    Public HasKnetFunc As Boolean = True ' Whether device supports K-Net functions
    Public HasScheduling As Boolean = True
    Public HasActionLimit As Boolean = False ' Whether device supports limitation of actions in Action Lists. (For example K-Touch TPs have limitation of 25 actions in each Action List)
    Public NoBlink As Boolean = False
    Public Version As Integer = 0 'Kt device driver version
    Public EdidPorts As Integer = 0 'devices with video inputs
    Public KNetId As Integer = 11 'Knet ID used by the device (same as used in original Manager software)
End Class
