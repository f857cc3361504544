using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Xsl;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.Utils;

namespace CalraVia.Converters.XmlToXml
{
    /// <summary>
    /// Converts an XML file with an XSLT stylesheet. The result is written beside the input, as
    /// &lt;input&gt;_&lt;stylesheet&gt;.xml (e.g. prj.xml with prj2conf.xslt gives prj_prj2conf.xml), so it
    /// never takes the name of the input or of the file its caller copies it to.
    /// </summary>
    public class Converter
    {
        private string _inputXml;
        private string _xsltFile;
        private TxtResourceManager _rm;

        /// <summary>
        /// Sets the file to convert, the stylesheet and the texts of the error message.
        /// </summary>
        public void Init(string inputXml, string xsltFile, TxtResourceManager rm)
        {
            _inputXml = inputXml;
            _xsltFile = xsltFile;
            _rm = rm;
        }

        /// <summary>
        /// Runs the stylesheet on the input; answers the files written.
        /// </summary>
        /// <exception cref="BTException">The stylesheet or the input cannot be read, or the stylesheet fails.</exception>
        public List<BTFileInfo> Convert()
        {
            string outputXml = Path.Combine(Path.GetDirectoryName(_inputXml),
                Path.GetFileNameWithoutExtension(_inputXml) + "_" + Path.GetFileNameWithoutExtension(_xsltFile) + ".xml");
            try
            {
                XslCompiledTransform transform = new XslCompiledTransform();
                transform.Load(_xsltFile);
                transform.Transform(_inputXml, outputXml);
            }
            catch (Exception ex)
            {
                throw new BTException(string.Format(BTUtil.GetStringFromMultipleDictionary("err.UnableConvertXml", _rm, null),
                    Path.GetFileName(_inputXml), Path.GetFileName(_xsltFile), ex.Message));
            }

            return new List<BTFileInfo> { new BTFileInfo(outputXml, null) };
        }
    }
}
