using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.IO;

namespace valvivex.CDA.Reader
{
    /// <summary>
    /// Classe generica per la lettura e la gestione di documenti del Fascicolo Sanitario Elettronico
    /// </summary>
    public abstract class CDAReader
    {
        #region [ Properties ] 

        /// <summary>
        /// Restituisce o imposta l'enumeratore che permette la navigazione degli elementi del CDAReader
        /// </summary>
        protected IEnumerator<XElement> NavigableElements { get; set; }

        #endregion

        #region [ Variables ] 

        String _file;
        XDocument _document;

        #endregion

        #region [ Constructors ] 
        
        /// <summary>
        /// Touching Document loads and checks the file before the derived class sets up navigation,
        /// so a missing or malformed file fails early with a coded error.
        /// </summary>
        public CDAReader(String file)
        {
            _file = file;

            var x = Document;

            SetNavigableElements();

            // Check is abstract and runs from the base constructor, before any fields of the
            // derived class are initialised by its own constructor body.
            Check();
        }

        public CDAReader(XDocument document)
        {
            _document = document;

            SetNavigableElements();

            Check();
        }

        #endregion
        #region [ Methods ] 

        /// <summary>
        /// Implementazione del metodo di navigazione prevede la corretta logica di codifica degli elementi necessari alla
        /// lettura dei dati
        /// </summary>
        protected abstract void SetNavigableElements();

        /// <summary>
        /// Implementazione del metodo di check del del CDA prevede la corretta logica di codifica degli elementi necessari alla
        /// lettura dei dati
        /// </summary>
        /// <returns></returns>
        protected abstract void Check();


        /// <summary>
        /// Ritorna vero se il reader si è correttamente posizionato sul prossimo elemento utilizzabile
        /// </summary>
        public Boolean Read()
        {
            if (NavigableElements != null)
            {
                return NavigableElements.MoveNext();
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Mappature elemento XElement in una collezione di CDAItem
        /// </summary>
        /// <param name="Xe"></param>
        /// <returns></returns>
        protected CDAItems MapXElementToCDAItems(XElement Xe)
        {
            CDAItems cdaItems = new CDAItems();

            if (Xe != null)
            {
                foreach (var xa in Xe.Attributes())
                {
                    cdaItems.Add(new CDAItem(xa.Name.LocalName, xa.Value));
                }
            }

            return cdaItems;
        }

        /// <summary>
        /// Restituisce l'XDocument corrente su cui lavorare
        /// </summary>
        protected XDocument Document
        {
            get
            {
                if (_document == null && !string.IsNullOrEmpty(_file))
                {
                    if (!File.Exists(_file))
                    {
                        ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0001);
                    }
                    
                    try
                    {
                        // Prohibiting DTDs and setting no resolver means the XML is parsed without
                        // processing DTDs or fetching external resources.
                        var settings = new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit, XmlResolver = null };
                        using (var reader = XmlReader.Create(_file, settings))
                        {
                            _document = XDocument.Load(reader);
                        }

                        // The file is checked right after loading; on the file constructor Check
                        // therefore runs twice.
                        Check();
                    }
                    catch (CDAException)
                    {
                        // Coded errors from Check pass through unchanged; any other failure while
                        // loading or checking is reported as ERRC0002.
                        throw;
                    }
                    catch
                    {
                        ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0002);
                    }
                }
                return _document;
            }
        }

        /// <summary>
        /// Restituiscel'elemento dell' XDocument utilizzando la local-name attraverso il metodo DescendantNodes
        /// </summary>
        /// <param name="xDocument"></param>
        /// <param name="elementName"></param>
        /// <returns></returns>
        protected CDAItems GetElement(XDocument xDocument, String elementName, Boolean throwExc=true)
        {
            foreach (XNode node in xDocument.DescendantNodes())
            {
                if (node is XElement)
                {
                    XElement element = (XElement)node;

                    if (element.Name.LocalName.Equals(elementName))
                    {
                        return MapXElementToCDAItems(element);
                    }
                }
            }
                        
            if (throwExc)
            {
                ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0003, elementName);
            }

            return MapXElementToCDAItems(null);
        }

        /// <summary>
        /// Wraps the first matching element in a new document, so later searches are limited to
        /// that subtree. Returns null when none matches and throwExc is false.
        /// </summary>
        protected XDocument GetSubDocument(XDocument xDocument, String elementName, Boolean throwExc = true)
        {
            foreach (XNode node in xDocument.DescendantNodes())
            {
                if (node is XElement)
                {
                    XElement element = (XElement)node;

                    if (element.Name.LocalName.Equals(elementName))
                    {
                        return new XDocument(element);
                    }
                }
            }

            if (throwExc)
            {
                ExceptionHelper.ThrowApplicationException(PrivateCatalogs.ErrorMessage.ERRC0003, "'" + elementName + "' in " + Environment.NewLine, xDocument.ToString());
            }

            return null;
        }


        /// <summary>
        /// Convertie una lista di elementi in una espressione xpath pronta per l'utilizzo con il metodo LINQ XDocument.Root.XPathSelectElements
        /// Ex: var path=CreateXPath("element1","element2","element3","element4"...);
        /// Ex: var result=XDocument.Root.XPathSelectElements(path);
        /// </summary>
        /// <param name="elementsName"></param>
        /// <returns></returns>
        protected String CreateXPath(params String[] elementsName)
        {
            StringBuilder sb = new StringBuilder();

            for (int i = 0; i < elementsName.Length; i++)
            {
                sb.Append("/*[local-name()='" + elementsName[i] +"']");
            }

            return sb.ToString();
        }

        #endregion
    }
}
