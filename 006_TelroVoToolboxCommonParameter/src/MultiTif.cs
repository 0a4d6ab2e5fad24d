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
            if (listKopierBelege.First().ToLower().Contains("pdf"))
                return;
            // The first file is opened before the PDF check on its file name below. A PDF that
            // only the name check would catch therefore reaches the Bitmap constructor first.
            var Image = new System.Drawing.Bitmap(listKopierBelege.First());
            var imgFirst = new Bitmap(Image);

            fileInfo = new FileInfo(listKopierBelege.First());
            if (fileInfo.Name.ToLower().Contains("pdf"))
                return;

            var neuerBelegLink = buchung.SuchstringBelegLink + "_M_0001.tif";

            // BELEGLINK is set before the save is attempted. It stays changed even when the save
            // fails or the target file already exists.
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
                // If the first frame fails to save, nothing is appended and the bitmaps are not
                // disposed on this path.
                return;
            }

            for (int i = 1; i < listKopierBelege.Count; i++)
            {
                if (!listKopierBelege[i].ToLower().Contains("pdf"))
                {
                    // Save the second and subsequent frames
                    var img = new Bitmap(listKopierBelege[i]);

                    try
                    {
                        // FrameDimensionPage is needed so that SaveAdd appends the image as a new
                        // page.
                        myEncoderParameters.Param[0] = new EncoderParameter(myEncoder, (long)EncoderValue.FrameDimensionPage);
                        if (buchung.Belegidentifikator == "ddms")
                            img.SetResolution(300, 300);
                        else
                            img.SetResolution(600, 300);

                        // A failing page is silently skipped and the remaining pages are still
                        // appended.
                        imgFirst.SaveAdd(img, myEncoderParameters);
                        // This Flush parameter is overwritten by FrameDimensionPage on the next
                        // page. After the last page it is never passed to a SaveAdd call.
                        myEncoderParameters.Param[0] = new EncoderParameter(myEncoder, (long)EncoderValue.Flush);
                    }
                    catch (Exception)
                    {
                    }

                    img.Dispose();
                }
            }

            Image.Dispose();

            imgFirst.Dispose();


        }
    }
}
