/*
 * Checks the XSLT step. Init takes the input file, the stylesheet and a third argument left null,
 * and Convert returns the written files as BTFileInfo. The result is not written as conf.xml in
 * the input's folder. A converter initialised again with a missing stylesheet throws BTException
 * on Convert.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using CalraVia.Converters.XmlToXml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using Xunit;

namespace CalraVia.Tests
{
    /// <summary>
    /// The XSLT conversion the device managers run between the project and the device's conf.xml.
    /// </summary>
    public class ConverterTests
    {
        [Fact]
        public void Convert_WritesTheStylesheetsResultBesideTheInput()
        {
            string folder = Path.Combine(Path.GetTempPath(), "conv-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            string input = Path.Combine(folder, "prj.xml");
            File.WriteAllText(input, "<configurator><setup><projectName>Plant</projectName></setup></configurator>");
            string xslt = Path.Combine(folder, "prj2conf.xslt");
            // The attribute value template copies projectName into the conf element's name
            // attribute, so the expected name is Plant.
            File.WriteAllText(xslt, @"<xsl:stylesheet version='1.0' xmlns:xsl='http://www.w3.org/1999/XSL/Transform'>
  <xsl:template match='/'><conf name='{configurator/setup/projectName}'/></xsl:template>
</xsl:stylesheet>");

            Converter converter = new Converter();
            converter.Init(input, xslt, null);
            List<BTFileInfo> files = converter.Convert();

            Assert.Single(files);
            Assert.NotEqual(Path.Combine(folder, "conf.xml"), files[0].FullPath);
            XmlDocument conf = new XmlDocument();
            conf.Load(files[0].FullPath);
            Assert.Equal("Plant", conf.DocumentElement.GetAttribute("name"));

            converter.Init(input, Path.Combine(folder, "missing.xslt"), null);
            Assert.Throws<BTException>(() => converter.Convert());
        }
    }
}
