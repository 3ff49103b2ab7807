' Describes a device's configuration as an object tree that XmlSerializer reads and writes.
' DeviceXml holds device-wide settings plus arrays of Port and Panel, and each Panel holds arrays
' of controls: buttons, labels, knobs, LEDs, frames, check boxes and sliders. Geometry and colours
' live in XmlIgnore fields of System.Drawing types or packed integers, while paired string
' properties carry them in the XML as comma-separated text. On load each string setter splits its
' text and overwrites the typed field only when the piece count matches; on save each getter
' rebuilds the text from the field. Field initializers supply the values used whenever an element
' or attribute is missing from the file.
Imports System.Xml.Serialization

''' <summary>
''' Base device configuration file class
''' </summary>
Public Class DeviceXml
    ''' <summary>
    ''' Serialized as a wrapper element holding one Port child per entry. When the element is absent
    ''' the array stays Nothing, so check it before iterating.
    ''' </summary>
    Public Ports() As Port
    Public Panels() As Panel
    Public MasterSlaveType As Integer
    Public IconFileName As String
    Public PortsImageFileName As String
    Public Model As String
    Public DeviceMountingType As String
    Public Protocol As Integer
    ''' <summary>
    ''' The defaults from here down are what a loaded object keeps when the file omits the element.
    ''' XmlSerializer builds the object with its parameterless constructor, which runs these
    ''' initializers, before it reads any XML.
    ''' </summary>
    Public HasIRIn As Integer = 0
    Public HasAdvancedFeatures As Boolean = True
    Public HasExternalRAM As Boolean = False
    Public HasKnetFunc As Boolean = True
    Public HasScheduling As Boolean = True
    Public HasActionLimit As Boolean = False
    Public NoBlink As Boolean = False

    Public Version As Integer = 0 ' zero - regular device , one - Device with kversion = 151
    Public EdidPorts As Integer = 0 ' this is number of EDID ports to select from (1-4)
    ''' <summary>
    ''' Device model id as used in KNET
    ''' </summary>
    Public KNetId As Integer = 11

    ''' <summary>
    ''' Each Port is written as a single element whose Id, Name and Type are attributes rather than
    ''' child elements.
    ''' </summary>
    Public Class Port
        <XmlAttribute("Id")> Public Id As Integer
        <XmlAttribute("Name")> Public Name As String
        <XmlAttribute("Type")> Public Type As String
    End Class

    Public Class Panel
        Public PanelType As String
        ''' <summary>
        ''' XmlElement on an array drops the wrapper element, so each title appears as a repeated
        ''' PanelTitle element directly inside the panel.
        ''' </summary>
        <XmlElement("PanelTitle")> Public _panelTitle() As PanelTitle
        ''' <summary>
        ''' Kept as a field, not a property, so the setter below can assign Width and Height in
        ''' place; in VB, assigning to a member of a structure returned by a property does not
        ''' compile.
        ''' </summary>
        <XmlIgnore> Public _panelSize As Drawing.Size
        ''' <summary>
        ''' The getter writes width then height, so a 300 by 120 size becomes "300,120"; the setter
        ''' reverses this.
        ''' </summary>
        <XmlElement("PanelSize")> Public Property PanelSize() As String
            Get
                Return _panelSize.Width & "," & _panelSize.Height
            End Get
            Set(ByVal value As String)
                ' Splits on commas. Any piece count other than two, such as "" or "1,2,3", is
                ' ignored and the previous size is kept. A piece that CInt cannot read, such as
                ' the empty tail of "300,", throws and fails the whole load.
                Dim values As String() = value.Split(","c)
                If values.Length = 2 Then
                    ' CInt rounds fractional text to even, so "2.5" becomes 2 and "3.5" becomes 4.
                    _panelSize.Width = CInt(values(0))
                    _panelSize.Height = CInt(values(1))
                End If
            End Set
        End Property

        <XmlIgnore> Public _panelPosition As Drawing.Point
        ''' <summary>
        ''' Uses the same X,Y text format and the same two-piece rule as PanelSize: index 0 is X and
        ''' index 1 is Y.
        ''' </summary>
        <XmlElement("PanelPosition")> Public Property PanelPosition() As String
            Get
                Return _panelPosition.X & "," & _panelPosition.Y
            End Get
            Set(ByVal value As String)
                Dim values As String() = value.Split(","c)
                If values.Length = 2 Then
                    _panelPosition.X = CInt(values(0))
                    _panelPosition.Y = CInt(values(1))
                End If
            End Set
        End Property

        Public Buttons() As Button
        Public Labels() As Label
        Public Knobs() As Knob
        Public Leds() As Led
        Public Frames() As Frame
        Public CheckBoxes() As CheckBox
        Public Sliders() As Slider

        ''' <summary>
        ''' Returns PanelType, which is Nothing when the file had no PanelType element.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return PanelType
        End Function


        ''' <summary>
        ''' Title placement is stored entirely in attributes, and Name falls back to "Front Panel"
        ''' when its attribute is absent.
        ''' </summary>
        Public Class PanelTitle
            <XmlAttribute("Name")> Public Name As String = "Front Panel"
            <XmlIgnore> Public _position As Drawing.Point
            ''' <summary>
            ''' Uses the same two-piece parsing as the panel's properties, but is written as an XML
            ''' attribute rather than an element.
            ''' </summary>
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _size As Drawing.Size
            <XmlAttribute("Size")> Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _size.Width = CInt(values(0))
                        _size.Height = CInt(values(1))
                    End If
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Geometry lives only in the typed _position and _size fields. The Position and Size
        ''' strings are recomputed from them on every read, so changing the fields directly is
        ''' reflected on the next save.
        ''' </summary>
        Public Class Button
            <XmlAttribute("Id")> Public Id As Integer
            <XmlAttribute("FixedLabel")> Public FixedLabel As String = String.Empty
            <XmlAttribute("Group")> Public Group As Integer
            ''' <summary>
            ''' Lock, Configurable, Switcher and RGBEn take these initial values when their
            ''' attributes are absent. HasLabel has no initializer and so defaults to False.
            ''' </summary>
            <XmlAttribute("Lock")> Public Lock As Integer = 0
            <XmlAttribute("Configurable")> Public Configurable As Boolean = True

            <XmlAttribute("Switcher")> Public Switcher As Boolean = False
            <XmlIgnore> Public _position As Drawing.Point
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    ' An attribute such as "12,40" sets X to 12 and Y to 40. A value without
                    ' exactly one comma leaves the previous point unchanged.
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _size As Drawing.Size
            <XmlAttribute("Size")> Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _size.Width = CInt(values(0))
                        _size.Height = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlAttribute("HasLabel")> Public HasLabel As Boolean
            <XmlAttribute("RGBEn")> Public RGBEn As Integer = 1
            ''' <summary>
            ''' Builds text such as "Button 7" from Id alone, so two buttons with the same Id print
            ''' identically.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return "Button " & Id.ToString
            End Function

        End Class

        ''' <summary>
        ''' Carries the button's Id, FixedLabel, Lock and geometry attributes, but has no group,
        ''' switcher or RGB options.
        ''' </summary>
        Public Class Label
            <XmlAttribute("Id")> Public Id As Integer
            <XmlAttribute("FixedLabel")> Public FixedLabel As String = String.Empty
            <XmlAttribute("Lock")> Public Lock As Integer = 0
            <XmlIgnore> Public _position As Drawing.Point
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _size As Drawing.Size
            ''' <summary>
            ''' Uses the same width,height format as Button.Size; an absent attribute leaves the
            ''' size at 0 by 0.
            ''' </summary>
            <XmlAttribute("Size")> Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _size.Width = CInt(values(0))
                        _size.Height = CInt(values(1))
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Builds text such as "Label 2" from Id alone.
            ''' </summary>
            Public Overrides Function ToString() As String
                Return "Label " & Id.ToString
            End Function
        End Class

        ''' <summary>
        ''' Configurable defaults to False here, whereas Button defaults it to True. MinVal and
        ''' MaxVal are stored exactly as read, and nothing in this class orders or clamps them.
        ''' </summary>
        Public Class Knob
            <XmlAttribute("Id")> Public Id As Integer
            <XmlAttribute("MinVal")> Public MinVal As Integer
            <XmlAttribute("MaxVal")> Public MaxVal As Integer
            <XmlAttribute("Name")> Public Name As String = String.Empty
            <XmlAttribute("Configurable")> Public Configurable As Boolean = False
            <XmlIgnore> Public _position As Drawing.Point
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _size As Drawing.Size
            <XmlAttribute("Size")> Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _size.Width = CInt(values(0))
                        _size.Height = CInt(values(1))
                    End If
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Adds a Border number, a caption in the Label attribute and a colour to the usual
        ''' position and size attributes.
        ''' </summary>
        Public Class Frame
            <XmlAttribute("Id")> Public Id As Integer
            <XmlAttribute("Border")> Public Border As Integer
            <XmlAttribute("Label")> Public Label As String = String.Empty
            <XmlIgnore> Public _position As Drawing.Point
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _size As Drawing.Size
            <XmlAttribute("Size")> Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _size.Width = CInt(values(0))
                        _size.Height = CInt(values(1))
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Holds a packed ARGB integer as produced by Color.ToArgb. Its default of 0 reads back
            ''' as "0,0,0".
            ''' </summary>
            <XmlIgnore> Public _color As Integer
            <XmlAttribute("Color")> Public Property Color() As String
                Get
                    ' Alpha is dropped on output, so only red, green and blue reach the file.
                    Dim c As Drawing.Color = Drawing.Color.FromArgb(_color)
                    Return c.R & "," & c.G & "," & c.B
                End Get
                Set(ByVal value As String)
                    ' Needs exactly three parts, and alpha is forced to 255. For example,
                    ' "10,20,30" gives ToArgb &HFF0A141E, which is -16116706 as an Integer. A
                    ' component outside 0 to 255 makes FromArgb throw ArgumentException and fails
                    ' the load.
                    Dim values As String() = value.Split(","c)
                    If values.Length = 3 Then
                        Dim c As Drawing.Color = Drawing.Color.FromArgb(255, CInt(values(0)), CInt(values(1)), CInt(values(2)))
                        _color = c.ToArgb()
                    End If
                End Set
            End Property

            Public Overrides Function ToString() As String
                Return "Frame " & Id.ToString
            End Function
        End Class

        ''' <summary>
        ''' An LED carries its own geometry plus two colours, each stored as packed ARGB in the same
        ''' way as Frame.Color.
        ''' </summary>
        Public Class Led
            <XmlAttribute("Id")> Public Id As Integer
            ''' <summary>
            ''' ParentId and ParentType are kept as plain attributes, and this class performs no
            ''' lookup on them.
            ''' </summary>
            <XmlAttribute("ParentId")> Public ParentId As Integer
            <XmlAttribute("ParentType")> Public ParentType As String
            <XmlIgnore> Public _position As Drawing.Point
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _size As Drawing.Size
            <XmlAttribute("Size")> Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _size.Width = CInt(values(0))
                        _size.Height = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _enabledColor As Integer
            ''' <summary>
            ''' Uses the same R,G,B output and fully opaque parsing as Frame.Color.
            ''' </summary>
            <XmlAttribute("EnabledColor")> Public Property EnabledColor() As String
                Get
                    Dim c As Drawing.Color = Drawing.Color.FromArgb(_enabledColor)
                    Return c.R & "," & c.G & "," & c.B
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 3 Then
                        Dim c As Drawing.Color = Drawing.Color.FromArgb(255, CInt(values(0)), CInt(values(1)), CInt(values(2)))
                        _enabledColor = c.ToArgb()
                    End If
                End Set
            End Property
            <XmlIgnore> Public _disabledColor As Integer
            ''' <summary>
            ''' Follows the same rules as EnabledColor; both colours default to 0 and read back as
            ''' "0,0,0" until set.
            ''' </summary>
            <XmlAttribute("DisabledColor")> Public Property DisabledColor() As String
                Get
                    Dim c As Drawing.Color = Drawing.Color.FromArgb(_disabledColor)
                    Return c.R & "," & c.G & "," & c.B
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 3 Then
                        Dim c As Drawing.Color = Drawing.Color.FromArgb(255, CInt(values(0)), CInt(values(1)), CInt(values(2)))
                        _disabledColor = c.ToArgb
                    End If
                End Set
            End Property

        End Class

        ''' <summary>
        ''' Has a position but no size attribute. The XML attribute is named Function and maps onto
        ''' FunctionName because XmlAttribute sets the attribute name independently of the field
        ''' name.
        ''' </summary>
        Public Class CheckBox
            <XmlAttribute("Id")> Public Id As Integer
            <XmlAttribute("Name")> Public Name As String
            <XmlAttribute("Function")> Public FunctionName As String

            <XmlIgnore> Public _position As Drawing.Point
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    ' Uses the same two-piece X,Y parsing as the other controls; an unparsable
                    ' piece throws during load.
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Combines Knob's MinVal and MaxVal range with CheckBox's Function attribute and Label's
        ''' Lock default of 0.
        ''' </summary>
        Public Class Slider
            <XmlAttribute("Id")> Public Id As Integer
            <XmlAttribute("MinVal")> Public MinVal As Integer
            <XmlAttribute("MaxVal")> Public MaxVal As Integer
            <XmlAttribute("Name")> Public Name As String
            <XmlAttribute("Function")> Public FunctionName As String
            <XmlAttribute("Lock")> Public Lock As Integer = 0
            <XmlIgnore> Public _position As Drawing.Point
            <XmlAttribute("Position")> Public Property Position() As String
                Get
                    Return _position.X & "," & _position.Y
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _position.X = CInt(values(0))
                        _position.Y = CInt(values(1))
                    End If
                End Set
            End Property
            <XmlIgnore> Public _size As Drawing.Size
            ''' <summary>
            ''' Parsed the same way as the other Size attributes; a missing attribute leaves 0 by 0.
            ''' </summary>
            <XmlAttribute("Size")> Public Property Size() As String
                Get
                    Return _size.Width & "," & _size.Height
                End Get
                Set(ByVal value As String)
                    Dim values As String() = value.Split(","c)
                    If values.Length = 2 Then
                        _size.Width = CInt(values(0))
                        _size.Height = CInt(values(1))
                    End If
                End Set
            End Property
        End Class

    End Class

End Class
