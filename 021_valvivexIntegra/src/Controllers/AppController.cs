using System.Collections.Generic;
using System.IO;
using System.Xml.Xsl;

namespace valvivex.Integra.Controllers
{
    /// <summary>
    /// Azioni "App/...".
    /// </summary>
    public class AppController : Controller
    {
        /// <summary>
        /// Trasformazioni XSL compilate, per nome file.
        /// </summary>
        public static readonly Dictionary<string, XslCompiledTransform> Transforms = new Dictionary<string, XslCompiledTransform>();

        /// <summary>
        /// Compila in anticipo le trasformazioni (*.xsl, *.xslt) presenti nella cartella dell'host.
        /// </summary>
        public void PreloadTransform()
        {
            foreach (var file in Directory.GetFiles(System.AppDomain.CurrentDomain.BaseDirectory, "*.xsl*"))
            {
                var transform = new XslCompiledTransform();
                transform.Load(file);
                lock (Transforms)
                {
                    Transforms[Path.GetFileName(file)] = transform;
                }
            }
        }
    }
}
