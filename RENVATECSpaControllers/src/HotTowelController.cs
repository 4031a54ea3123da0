/*
 * Returns the default view from Index and accepts posted file uploads, writing each to disk under
 * ~/Uploads and answering with JSON. Both upload actions go through processFile, which creates the
 * target folder, copies the posted stream, and reports the stored name and path. General uploads
 * keep the client's file name inside a fresh GUID folder and are refused when the extension is on
 * the blocked list. DFQ uploads get a generated GUID name in a shared folder.
 */
using System;
using System.Web;
using System.Web.Hosting;
using System.Web.Mvc;
using RENVATEC.Data;
using RENVATEC.Service.Interfaces;
using RENVATEC.Unity.Attributes;

namespace RENVATEC.Spa.Controllers 
{
    /// <summary>
    /// HotTowelController
    /// </summary>
    [IoC(Lifetime = IocLifetime.Request)]
    public class HotTowelController : Controller 
    {
        private readonly RENVATECLogger logger = new RENVATECLogger();

        /// <summary>
        /// Extensions that Upload rejects, matched case-insensitively; they cover server-side page,
        /// handler, service and configuration types.
        /// </summary>
        private static readonly string[] blockedExtensions =
        {
            ".aspx", ".asp", ".ashx", ".asmx", ".ascx", ".asax", ".axd", ".asa", ".cer",
            ".cshtml", ".vbhtml", ".config", ".svc", ".master", ".soap", ".rem",
            ".shtml", ".shtm", ".stm", ".php"
        };

        private static bool isBlockedExtension(string name)
        {
            // Trailing dots and spaces are stripped first, so "page.ASPX. " is read as ".ASPX" and
            // still matches.
            var ext = System.IO.Path.GetExtension(name.TrimEnd('.', ' '));
            return Array.Exists(blockedExtensions, e => string.Equals(e, ext, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>
        /// Index
        /// </summary>
        /// <returns></returns>
        public ActionResult Index() 
        {
            return View();
        }

        /// <summary>
        /// Copies the posted file to path plus name in 4096-byte chunks, creating the folder if
        /// needed and overwriting any file with that name. Success replies with content type
        /// text/html; failure replies with JSON allowed over GET.
        /// </summary>
        private JsonResult processFile(HttpPostedFileBase formDataHeader, string path, string name)
        {
            try
            {
                if (!System.IO.Directory.Exists(path))
                {
                    System.IO.Directory.CreateDirectory(path);
                }
                string fname = name;

                System.IO.Stream inStream = formDataHeader.InputStream;
                System.IO.FileStream outStream = new System.IO.FileStream(path + fname, System.IO.FileMode.Create, System.IO.FileAccess.Write, System.IO.FileShare.None);
                int nRead;
                Byte[] Buffer = new Byte[4096];
                while ((nRead = inStream.Read(Buffer, 0, 4096)) > 0)
                    outStream.Write(Buffer, 0, nRead);
                outStream.Close();
                inStream.Close();
                outStream.Dispose();
                inStream.Dispose();

                return Json(new { success = true, message = fname, path = path }, "text/html");
            }
            catch (Exception ex)
            {
                logger.LogError(ex.Message, ex);
                return Json(new { success = false, message = ex.Message }, JsonRequestBehavior.AllowGet);
            }
        }

        [AcceptVerbs(HttpVerbs.Post)]
        public JsonResult Upload(HttpPostedFileBase Filedata)
        {
            if (Filedata != null)
            {
                try
                {
                    // A new GUID folder for each upload keeps two files with the same name from
                    // overwriting each other.
                    var path = Server.MapPath(@"~/Uploads/" + Guid.NewGuid() + "/");
                    // GetFileName strips any client-supplied directory part before the extension
                    // check.
                    var name = System.IO.Path.GetFileName(Filedata.FileName);
                    if (isBlockedExtension(name))
                    {
                        return Json(new { success = false, message = RENVATECStrings.Properties.Resources.Controller_FileUploadError }, JsonRequestBehavior.AllowGet);
                    }
                    return processFile(Filedata, path, name);
                }
                catch (Exception ex)
                {
                    logger.LogError(ex.Message, ex);
                    return Json(new { success = false, message = ex.Message }, JsonRequestBehavior.AllowGet);
                }
            }
            // Reached only when no file was posted; the session's UICulture is applied before the
            // error text is read from resources.
            var lang = HttpContext.Session["UICulture"] as string;
            RENVATECApplication.Current.SetCurrentLanguage(lang);

            return Json(
                   new 
                   {
                       success = false,
                       message = RENVATECStrings.Properties.Resources.Controller_FileUploadError
                   }, JsonRequestBehavior.AllowGet);
        }

        [AcceptVerbs(HttpVerbs.Post)]
        public JsonResult QDASDFQUpload(HttpPostedFileBase Filename)
        {
            if (Filename != null)
            {
                try
                {
                    var path = Server.MapPath(@"~/Uploads/QDAS/");
                    // The client's file name is ignored, so no extension check is needed here;
                    // every DFQ file shares one folder under a unique name.
                    var name = Guid.NewGuid() + ".dfq";
                    return processFile(Filename, path, name);
                }
                catch (Exception ex)
                {
                    logger.LogError(ex.Message, ex);
                    return Json(new { success = false, message = ex.Message }, JsonRequestBehavior.AllowGet);
                }
            }
            var lang = HttpContext.Session["UICulture"] as string;
            RENVATECApplication.Current.SetCurrentLanguage(lang);

            return Json(
                   new 
                   {
                       success = false,
                       message = RENVATECStrings.Properties.Resources.Controller_FileUploadError
                   }, JsonRequestBehavior.AllowGet);
        }
    }
}
