/*
 * String helpers for slash-separated save paths: the URL authority, splitting with escaped slashes
 * kept, reading the wildcard level count and sub-path from a '*' segment, checking segment counts,
 * and taking the segment before a sub-path. InsertTagUtility chains the last four when matching
 * locations.
 */
using System;

using System.Collections.Generic;



namespace RallaVik.DMF.Outlook.Rules.Utility

{

    public static class PathUtility

    {

        public static string GetPathAuthority(string path)

        {

            if (string.IsNullOrEmpty(path) || path.Trim() == string.Empty)

            {

                return string.Empty;

            }



            var url = new Uri(path);



            return url.GetLeftPart(UriPartial.Authority);

        }



        /// <summary>
        /// A temporary placeholder hides each '\/' during the split. Example: 'a/b\/c/d' gives 'a',
        /// 'b\/c' and 'd'.
        /// </summary>
        public static string[] GetSavePathSegments(string savePath, string[] pathSegmentDelimiter, StringSplitOptions stringSplitOptions = StringSplitOptions.None)

        {

            var placeHolder = GetUniqueIdentifier(savePath);



            var segments = savePath.Replace("\\/", placeHolder).Split(pathSegmentDelimiter, stringSplitOptions);



            for (var i = 0; i < segments.Length; i++)

            {

                var segment = segments[i];



                if (segment.Contains(placeHolder))

                {

                    segments[i] = segment.Replace(placeHolder, "\\/");

                }

            }



            return segments;

        }



        /// <summary>
        /// Reads the text after the first '*'. Examples: ['x/', '3'] gives 3 with no sub-path;
        /// ['x/', '2/Docs'] gives 2 and sub-path '/Docs'; a single segment gives 0; text with no
        /// leading number gives 0.
        /// </summary>
        public static int GetNumberOfExpectedWildcardLevels(IReadOnlyList<string> pathSegments, out string subPath)

        {

            subPath = string.Empty;

            if (pathSegments.Count > 1)

            {

                subPath = pathSegments[1];

            }

            else

            {

                return 0;

            }



            int levels;

            if (int.TryParse(subPath, out levels))

            {

                subPath = string.Empty;

                return levels;

            }



            var slashIndex = subPath.IndexOf("/", StringComparison.OrdinalIgnoreCase);

            var levelsAsString = slashIndex < 0 ? string.Empty : subPath.Substring(0, slashIndex);

            int.TryParse(levelsAsString, out levels);

            subPath = subPath.TrimStart(levelsAsString.ToCharArray());



            return levels;

        }



        public static bool DoesPathHaveExpectedNumberOfLevels(int levels, string expectedPath, string currentPath)

        {

            if (levels <= 0)

            {

                return true;

            }



            var expectedSegments = expectedPath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);

            var currentSegments = currentPath.Split(new[] { '/' }, StringSplitOptions.RemoveEmptyEntries);



            return currentSegments.Length == expectedSegments.Length + (levels - 1);

        }



        /// <summary>
        /// Examples: 'a/b/c' with no sub-path gives 'c'; 'a/b/Docs' with '/Docs' gives 'b'. The
        /// containment test is case-sensitive, though the later search ignores case.
        /// </summary>
        public static string GetPathSegmentPrecedingSubPath(string path, string subPath)

        {

            if (string.IsNullOrEmpty(path))

            {

                return string.Empty;

            }



            if (string.IsNullOrEmpty(subPath))

            {

                return path.Substring(path.LastIndexOf('/')).Trim(new[] { '/' });

            }



            if (!path.Contains(subPath))

            {

                return string.Empty;

            }



            var pathMinusSubPath = path.Substring(0, path.LastIndexOf(subPath, StringComparison.OrdinalIgnoreCase));

            return pathMinusSubPath.Substring(pathMinusSubPath.LastIndexOf('/')).Trim(new[] { '/' });

        }



        /// <summary>
        /// Uses the current tick count in hex, retrying until that text does not appear in the
        /// path.
        /// </summary>
        private static string GetUniqueIdentifier(string path)

        {

            var placeHolder = DateTime.Now.Ticks.ToString("x");

            while (path.Contains(placeHolder))

            {

                placeHolder = DateTime.Now.Ticks.ToString("x");

            }



            return placeHolder;

        }

    }

}
