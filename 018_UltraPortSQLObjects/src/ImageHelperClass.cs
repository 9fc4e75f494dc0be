using System;
using System.IO;
using System.Text;
using System.Drawing;
using System.Drawing.Imaging;

namespace UltraPortSQLObjects
{
    /// <summary>
    /// Converts System.Drawing.Image to base64 string for HTML and static image displays of images etc.
    /// </summary>
    internal class ImageHelperClass
    {
        /// <summary>
        /// Default constructor of the instance
        /// </summary>
        public ImageHelperClass()
        {

        }
        /// <summary>
        /// Converts an Image to a base64 string which can be passed to HTML controls without invalidating this class instance.
        /// </summary>
        /// <param name="imgToUse">System.Drawing.Image to convert</param>
        /// <param name="imgFormatToUse">The .NET Image Format type used to encode the image.</param>
        /// <returns></returns>
        public string ImageToBase64String(Image imgToUse, ImageFormat imgFormatToUse)
        {
            using(MemoryStream stream = new MemoryStream())
            {
                // The image is encoded in the given format; a null image or format throws to the
                // caller, since there is no catch here.
                imgToUse.Save(stream, imgFormatToUse);
                var MyReturn = Convert.ToBase64String(stream.ToArray());
                stream.Close();
                return MyReturn;
            }
        }
        /// <summary>
        /// Converts an Image to a base64 string which can be passed to HTML controls including the mime type string for PNG formated data strings.
        /// </summary>
        /// <param name="imgToUse">System.Drawing.Image to convert</param>
        /// <param name="imgFormatToUse">The .NET Image Format type used to encode the image.</param>
        /// <returns></returns>
        public string ImageToHTMLSRCValue(Image imgToUse, ImageFormat imgFormatToUse)
        {
            // The prefix always names PNG, whatever format is passed, so the format should be
            // ImageFormat.Png for the MIME type to match the data.
            var sbReturn = new StringBuilder("data:image/png;base64,");
            sbReturn.Append(this.ImageToBase64String(imgToUse, imgFormatToUse));
            return sbReturn.ToString();
        }
        /// <summary>
        /// Converts/Decodes a base64 string to a System.Drawing.Image that can be passed to a control that accepts an Image as a parameter.
        /// </summary>
        /// <param name="base64">The base64 string to convert into a System.Drawing.Image data type.</param>
        /// <returns></returns>
        public Image ImageFromBase64String(string base64)
        {
            try
            {
                using (MemoryStream stream = new MemoryStream(Convert.FromBase64String(base64)))
                {
                    // Image.FromStream expects its stream to stay open for the life of the image,
                    // so the decoded image is copied into a Bitmap that does not depend on the stream.
                    Image MyReturn;
                    using (Image decoded = Image.FromStream(stream))
                    {
                        MyReturn = new Bitmap(decoded);
                    }
                    stream.Close();
                    return MyReturn;
                }
            }
            catch
            {
                // Bad base64 or image data returns the warning resource image instead of throwing,
                // so callers cannot tell a failed decode from a real image.
                return Properties.Resources.WarningHS;
            }
        }
    }
}
