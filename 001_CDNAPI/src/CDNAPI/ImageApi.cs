/*
 * Static helpers keyed on a file's lowercased extension: one appends a single zero byte to a local
 * image so its bytes (and any hash of them) change, and two set the response Content-Type for
 * .jpg, .bmp, .png, .xml or .css, leaving anything else unchanged.
 */
using System;
using System.IO;
using System.Web;

namespace CDNAPI
{
    public class ImageApi
    {
        /// <summary>
        /// 图片文件末尾追加一个字节
        /// </summary>
        /// <param name="context"></param>
        /// <param name="imgPath"></param>
        public static void ChangeImageMD5(HttpContext context, string imgPath)
        {
            string ext = Path.GetExtension(imgPath).ToLower();

            if (ext == ".jpg" || ext == ".bmp" || ext == ".png")
            {
                // FileMode.Append seeks to the end, so the existing image data is kept and exactly
                // one byte is added; if the mapped file does not exist, Append creates it holding
                // only that byte.
                FileStream fs = new FileStream(context.Server.MapPath(imgPath), FileMode.Append, FileAccess.Write);
                byte[] c = { 0 };
                fs.Write(c, 0, c.Length);
                fs.Close();
            }
        }



        /// <summary>
        /// 图片content类型判断（如果没有MIME类型，IE可以用图片客户端，但FLASH就不行了）
        /// </summary>
        /// <param name="context"></param>
        /// <param name="imgPath"></param>
        public static void WriteImageContentType(HttpContext context, string imgPath)
        {
            if (context == null)
                return;

            // An empty extension (for example "/img/logo") skips every branch, so the response
            // keeps whatever ContentType it already had.
            if (!string.IsNullOrEmpty(Path.GetExtension(imgPath)))
            {
                string ext = Path.GetExtension(imgPath).ToLower();
                if (ext == ".jpg" || ext == ".bmp" || ext == ".png")
                {
                    // For ".jpg" the type is spelled "image/jpeg"; the others drop the leading
                    // dot, so ".png" gives "image/png" and ".bmp" gives "image/bmp".
                    context.Response.ContentType = ext == ".jpg" ? "image/jpeg" : "image/" + ext.Substring(1);
                }
                else if (ext == ".xml")
                {
                    context.Response.ContentType = "text/xml";
                }
                else if (ext == ".css")
                {
                    context.Response.ContentType = "text/css";
                }
            }
        }
        public static void WriteContentType(HttpContext context, string realUrl)
        {
            // Unlike WriteImageContentType, every exception here is caught and discarded, so a
            // failure before the assignment just leaves the content type as it was; emptiness is
            // checked on realUrl itself rather than on its extension.
            try
            {

                if (context == null)
                    return;
                if (!string.IsNullOrEmpty(realUrl))
                {
                    string ext = Path.GetExtension(realUrl).ToLower();
                    if (ext == ".jpg" || ext == ".bmp" || ext == ".png")
                    {
                        context.Response.ContentType = ext == ".jpg" ? "image/jpeg" : "image/" + ext.Substring(1);
                    }
                    else if (ext == ".xml")
                    {
                        context.Response.ContentType = "text/xml";
                    }
                    else if (ext == ".css")
                    {
                        context.Response.ContentType = "text/css";

                    }
                }
            }
            catch
            {
            }
        }
    }
}
