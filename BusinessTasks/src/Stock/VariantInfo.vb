Imports System.Globalization
Imports dorrador.Sys.Tools

Namespace Global.dorrador.BusinessTasks.Stock.StockVariants

    ''' <summary>
    ''' One variant share of a stock quantity: variant, quantity, description and the
    ''' ";"-separated serial number (ident group) IDs.
    ''' </summary>
    Public Class VariantInfoPos
        Public lVariantID As Integer
        Public cQuantity As Decimal
        Public sVariantDesc As String = ""
        Public sIdentGroups As String = ""
    End Class

    ''' <summary>
    ''' How a stock quantity splits into variants, as stored with stock movements and
    ''' reservations (ProductInfo / VariantInfo columns):
    ''' &lt;VariantInfo&gt;&lt;Configs&gt;&lt;MainVariantID/&gt;&lt;QuantitySelected/&gt;&lt;Config&gt;&lt;VariantID/&gt;&lt;Quantity/&gt;&lt;VariantDesc/&gt;&lt;IdentGroups/&gt;&lt;/Config&gt;...&lt;/Configs&gt;&lt;/VariantInfo&gt;
    ''' </summary>
    Public Class VariantInfo

        Public oMember As New DynamicObject
        Public VariantPositions As New List(Of VariantInfoPos)

        ''' <summary>
        ''' The variant info as XML. With bWithRoot the Configs node is wrapped in a VariantInfo
        ''' root, as the stored texts are; without it the Configs node alone is returned.
        ''' </summary>
        Public Function sXML(ByVal bWithRoot As Boolean) As String
            Dim oSb As New System.Text.StringBuilder
            Dim cSum As Decimal
            Dim oPos As VariantInfoPos

            For Each oPos In VariantPositions
                cSum += oPos.cQuantity
            Next
            oSb.Append("<Configs>")
            oSb.Append("<MainVariantID>" & oMember.lProp("MainVariantID", 0) & "</MainVariantID>")
            oSb.Append("<QuantitySelected>" & cSum.ToString(CultureInfo.InvariantCulture) & "</QuantitySelected>")
            For Each oPos In VariantPositions
                oSb.Append("<Config>")
                oSb.Append("<VariantID>" & oPos.lVariantID & "</VariantID>")
                oSb.Append("<Quantity>" & oPos.cQuantity.ToString(CultureInfo.InvariantCulture) & "</Quantity>")
                oSb.Append("<VariantDesc>" & System.Security.SecurityElement.Escape(oPos.sVariantDesc) & "</VariantDesc>")
                oSb.Append("<IdentGroups>" & System.Security.SecurityElement.Escape(oPos.sIdentGroups) & "</IdentGroups>")
                oSb.Append("</Config>")
            Next
            oSb.Append("</Configs>")
            If bWithRoot Then Return "<VariantInfo>" & oSb.ToString() & "</VariantInfo>"
            Return oSb.ToString()
        End Function

        ''' <summary>
        ''' Reads a variant info XML (with or without the root). Returns False for text that is
        ''' no variant info.
        ''' </summary>
        Public Function bSetXml(ByVal sXml As String, ByVal bWithRoot As Boolean) As Boolean
            Dim oDoc As New System.Xml.XmlDocument
            Dim oConfigs As System.Xml.XmlNode
            Dim oNode As System.Xml.XmlNode
            Dim oPos As VariantInfoPos

            Try
                oDoc.LoadXml(sXml)
            Catch ex As System.Xml.XmlException
                Return False
            End Try
            oConfigs = oDoc.SelectSingleNode("//Configs")
            If oConfigs Is Nothing Then Return False

            VariantPositions.Clear()
            oMember.set_Prop("MainVariantID", msText(oConfigs, "MainVariantID"))
            For Each oNode In oConfigs.SelectNodes("Config")
                oPos = New VariantInfoPos
                Integer.TryParse(msText(oNode, "VariantID"), oPos.lVariantID)
                Decimal.TryParse(msText(oNode, "Quantity"), NumberStyles.Number, CultureInfo.InvariantCulture, oPos.cQuantity)
                oPos.sVariantDesc = msText(oNode, "VariantDesc")
                oPos.sIdentGroups = msText(oNode, "IdentGroups")
                VariantPositions.Add(oPos)
            Next
            Return True
        End Function

        Private Shared Function msText(ByVal oParent As System.Xml.XmlNode, ByVal sName As String) As String
            Dim oNode As System.Xml.XmlNode = oParent.SelectSingleNode(sName)
            If oNode Is Nothing Then Return ""
            Return oNode.InnerText
        End Function

    End Class

End Namespace
