/*
 * Static lookups that find parts and elements inside an Open XML presentation. They find slides by
 * their text or by position, shapes and pictures by name, layouts and layout placeholders by name,
 * and image data as Base64. Each lookup returns the first match, or null or an empty string when
 * nothing matches. The position and layout lookups also turn exceptions into null. The shape,
 * picture and image lookups take a SlidePart, such as one returned by the slide lookups.
 */
using System;
using System.Linq;
using DocumentFormat.OpenXml.Packaging;
using DocumentFormat.OpenXml.Presentation;
using A = DocumentFormat.OpenXml.Drawing;
using C = DocumentFormat.OpenXml.Drawing.Charts;

namespace RalnoVex.PowerPoint
{
    static class pptfunc
    {
        /// <summary>
        /// 取得標題頁
        /// </summary>
        /// <param name="body"></param>
        /// <param name="title"></param>
        /// <returns></returns>
        public static SlidePart getSlidePart(PresentationPart body, string title)
        {
            // InnerText joins the text of every element on the slide, so an exact match needs the
            // slide's whole text to equal title, not just its title shape.
            foreach (var s in body.SlideParts)
                if (s.Slide.InnerText == title)
                    return s;

            return null;

        }

        /// <summary>
        /// 取得投影片
        /// </summary>
        /// <param name="body"></param>
        /// <param name="title"></param>
        /// <returns></returns>
        public static SlidePart getSlidePart1(PresentationPart body, string startwith_title)
        {
            // Returns the first slide, in SlideParts enumeration order, whose combined text starts
            // with the given string. An empty string matches the first slide.
            foreach (var s in body.SlideParts)
                if (s.Slide.InnerText.StartsWith(startwith_title))
                    return s;

            return null;

        }

        /// <summary>
        /// 取得投影片No2
        /// </summary>
        /// <param name="body"></param>
        /// <param name="title"></param>
        /// <returns></returns>
        public static SlidePart getSlidePart2(PresentationPart body, string startwith_title)
        {
            // Works like the prefix search but matches the string anywhere in the slide's combined
            // text.
            foreach (var s in body.SlideParts)
                if (s.Slide.InnerText.Contains(startwith_title))
                    return s;

            return null;

        }


        /// <summary>
        /// 取得SlidePart3,依RelationshipId順序取得
        /// </summary>
        /// <param name="body"></param>
        /// <param name="idx"></param>
        /// <returns></returns>
        public static SlidePart getSlidePart3(PresentationPart body, int idx)
        {
            // idx is zero-based in presentation order, which comes from SlideIdList rather than
            // from the order of SlideParts. Example: idx 1 takes the second SlideId, reads its
            // relationship id and returns the slide part registered under that id.
            try
            {
                var rel = body.Presentation.SlideIdList.Elements<SlideId>().ToList();
                var relid = rel[idx].RelationshipId.Value.ToString();

                var pp = body.SlideParts.ToList();
                foreach (var p in pp)
                {
                    if (body.GetIdOfPart(p) == relid)
                        return p;
                }

                // Falls back to the SlideParts position when no part carries the id. An
                // out-of-range idx or a missing slide id list throws and returns null.
                return pp[idx];
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// 取得shape
        /// </summary>
        /// <param name="sp"></param>
        /// <param name="nm"></param>
        /// <returns></returns>
        public static Shape getShapeByName(SlidePart sp, string nm)
        {
            // Only direct Shape children of the shape tree are searched, so shapes inside groups
            // are not found. The name must match exactly.
            foreach (var s in sp.Slide.CommonSlideData.ShapeTree.Elements<Shape>().ToList())
                if (s.NonVisualShapeProperties.NonVisualDrawingProperties.Name.Value.ToString() == nm)
                    return s;

            return null;
        }

        /// <summary>
        /// 取得shape,startswith
        /// </summary>
        /// <param name="sp"></param>
        /// <param name="nm"></param>
        /// <returns></returns>
        public static Shape getShapeByName1(SlidePart sp, string nm)
        {
            // Matches the shape name by prefix; the first matching shape in tree order wins.
            foreach (var s in sp.Slide.CommonSlideData.ShapeTree.Elements<Shape>().ToList())
                if (s.NonVisualShapeProperties.NonVisualDrawingProperties.Name.Value.ToString().StartsWith(nm))
                    return s;

            return null;
        }

        /// <summary>
        /// 取得圖形
        /// </summary>
        /// <param name="sp"></param>
        /// <param name="nm"></param>
        /// <returns></returns>
        public static Picture getPictureByName1(SlidePart sp, string nm)
        {
            // Applies the same prefix rule to Picture elements.
            foreach (var s in sp.Slide.CommonSlideData.ShapeTree.Elements<Picture>().ToList())
                if (s.NonVisualPictureProperties.NonVisualDrawingProperties.Name.Value.ToString().StartsWith(nm))
                    return s;

            return null;
        }

        /// <summary>
        /// 取得圖片 base64
        /// </summary>
        /// <param name="sp"></param>
        /// <param name="embid"></param>
        /// <returns></returns>
        public static string getbase64FromStream(SlidePart sp, string embid)
        {
            // embid is a relationship id, such as the embed value of a picture's blip, and is
            // matched against the slide's image parts.
            foreach (var s in sp.ImageParts)
            {

                if (sp.GetIdOfPart(s) == embid)
                {
                    System.IO.Stream stream = s.GetStream();
                    byte[] imgBytes = new byte[stream.Length];
                    int offset = 0, n;
                    // Read can return fewer bytes than requested, so the loop continues until the
                    // buffer is full or the stream ends.
                    while (offset < imgBytes.Length && (n = stream.Read(imgBytes, offset, imgBytes.Length - offset)) > 0)
                        offset += n;

                    return Convert.ToBase64String(imgBytes);

                }
            }
            // Returns an empty string when no image part has the id.
            return "";
        }

        /// <summary>
        /// 取得圖片 base64
        /// </summary>
        /// <param name="sp"></param>
        /// <param name="embid"></param>
        /// <returns></returns>
        public static string getbase64FromStream1(SlideMasterPart sp, string embid)
        {
            // Same as the slide version but searches the images related to a slide master.
            foreach (var s in sp.ImageParts)
            {

                if (sp.GetIdOfPart(s) == embid)
                {
                    System.IO.Stream stream = s.GetStream();
                    byte[] imgBytes = new byte[stream.Length];
                    int offset = 0, n;
                    while (offset < imgBytes.Length && (n = stream.Read(imgBytes, offset, imgBytes.Length - offset)) > 0)
                        offset += n;

                    return Convert.ToBase64String(imgBytes);

                }
            }
            return "";
        }

        /// <summary>
        /// 取得layout
        /// </summary>
        /// <param name="body"></param>
        /// <param name="nm"></param>
        /// <returns></returns>
        public static SlideLayoutPart getSlideLayoutByName(PresentationPart body, string nm)
        {
            try
            {
                // Only the layouts of the first slide master are searched. First throws when none
                // matches, and the catch turns that into null.
                return (from s in (body.SlideMasterParts.ElementAt(0)).SlideLayoutParts
                        where s.SlideLayout.CommonSlideData.Name == nm
                        select s).First();
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// 由layout取得placeholders
        /// </summary>
        /// <param name="sp"></param>
        /// <param name="nm"></param>
        /// <returns></returns>
        public static Shape getShapeByNameInLayout(SlideLayoutPart sp, string nm)
        {
            try
            {
                // Matches the name exactly among direct Shape children. When no shape matches, or
                // a shape lacks its name properties, the lookup throws and returns null.
                return (from s in sp.SlideLayout.CommonSlideData.ShapeTree.Elements<Shape>()
                        where s.NonVisualShapeProperties.NonVisualDrawingProperties.Name.Value.ToString() == nm
                        select s).First<Shape>();
            }
            catch
            {
                return null;
            }
        }
    }
}
