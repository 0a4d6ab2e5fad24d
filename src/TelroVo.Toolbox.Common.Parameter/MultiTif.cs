using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.Linq;
using System.Text;

namespace TelroVo.Toolbox.Common.Parameter
{
    public class MultiTif
    {
        FileInfo fileInfo;

        /// <summary>
        /// Merges the booking's receipt images into one multi-page TIFF and points BELEGLINK at it.
        /// The list must hold at least one path, since First() throws on an empty list. PDF paths
        /// are skipped; a PDF as the first entry aborts everything.
        /// </summary>
        public void BelegeAufteilen(List<string> listKopierBelege, Buchung buchung, Faktoren faktoren, string pathExportBelege)
        {
            if (Path.GetFileName(listKopierBelege.First()).ToLower().Contains("pdf"))
                return;
            // The check above already tests the file name, so the name check below never
            // returns.
            var Image = new System.Drawing.Bitmap(listKopierBelege.First());
            var imgFirst = new Bitmap(Image);

            fileInfo = new FileInfo(listKopierBelege.First());
            if (fileInfo.Name.ToLower().Contains("pdf"))
                return;

            var neuerBelegLink = buchung.SuchstringBelegLink + "_M_0001.tif";

            // BELEGLINK is set before the save is attempted. It is reset when the save fails and
            // stays changed when the target file already exists.
            var alterBelegLink = buchung.BELEGLINK;
            buchung.BELEGLINK = neuerBelegLink;


            ImageCodecInfo myImageCodecInfo = null;
            // Get requested encoder.
            ImageCodecInfo[] xencoders = ImageCodecInfo.GetImageEncoders();
            foreach (ImageCodecInfo xenc in xencoders)
            {
                if (xenc.MimeType == "image/tiff")
                {
                    myImageCodecInfo = xenc;
                    break;
                }
            }
            System.Drawing.Imaging.Encoder myEncoder = System.Drawing.Imaging.Encoder.SaveFlag;
            // Create an encoder parameters object with one parameter. 
            EncoderParameters myEncoderParameters = new EncoderParameters(1);

            // MultiFrame on the first Save opens a multi-frame file, and later frames are appended
            // with SaveAdd.
            myEncoderParameters.Param[0] = new EncoderParameter(myEncoder, (long)EncoderValue.MultiFrame);

            // Both frame loops use the same rule: "ddms" gets 300x300 dpi and everything else
            // 600x300. Keep the two in step.
            if (buchung.Belegidentifikator == "ddms")
                imgFirst.SetResolution(300, 300);
            else
                imgFirst.SetResolution(600, 300);

            try
            {
                // An existing target file is never overwritten. The method returns without
                // appending, so a second run for the same booking adds no pages.
                if (!File.Exists(Path.Combine(pathExportBelege, neuerBelegLink)))
                    imgFirst.Save(Path.Combine(pathExportBelege, neuerBelegLink), myImageCodecInfo, myEncoderParameters);  // save the first frame
                else
                {
                    imgFirst.Dispose();
                    Image.Dispose();
                    return;

                }
            }
            catch (Exception)
            {
                // If the first frame fails to save, nothing is appended, the bitmaps are
                // disposed and the error is passed on.
                buchung.BELEGLINK = alterBelegLink;
                imgFirst.Dispose();
                Image.Dispose();
                throw;
            }

            try
            {
            for (int i = 1; i < listKopierBelege.Count; i++)
            {
                if (!Path.GetFileName(listKopierBelege[i]).ToLower().Contains("pdf"))
                {
                    // Save the second and subsequent frames
                    Bitmap img = null;

                    try
                    {
                        img = new Bitmap(listKopierBelege[i]);
                        // FrameDimensionPage is needed so that SaveAdd appends the image as a new
                        // page.
                        myEncoderParameters.Param[0] = new EncoderParameter(myEncoder, (long)EncoderValue.FrameDimensionPage);
                        if (buchung.Belegidentifikator == "ddms")
                            img.SetResolution(300, 300);
                        else
                            img.SetResolution(600, 300);

                        // A failing or unreadable page is silently skipped and the remaining
                        // pages are still appended.
                        imgFirst.SaveAdd(img, myEncoderParameters);
                        // This Flush parameter is overwritten by FrameDimensionPage on the next
                        // page. After the last page a Flush is passed to SaveAdd below the loop.
                        myEncoderParameters.Param[0] = new EncoderParameter(myEncoder, (long)EncoderValue.Flush);
                    }
                    catch (Exception)
                    {
                    }

                    img?.Dispose();
                }
            }

            // Where the platform cannot append frames (Mono), the flush fails like the pages
            // above and the single-page file stands.
            myEncoderParameters.Param[0] = new EncoderParameter(myEncoder, (long)EncoderValue.Flush);
            try { imgFirst.SaveAdd(myEncoderParameters); } catch (NotImplementedException) { }
            }
            finally
            {
            Image.Dispose();

            imgFirst.Dispose();
            }


        }
    }
}
