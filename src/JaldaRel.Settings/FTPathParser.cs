/*
 * Turns a configured folder or file path into a concrete one. The first backslash-separated piece
 * may be a %variable% or a folder keyword such as Documents or Desktop, later pieces may hold
 * %name% variables, and each is expanded. ParsePath splits the path and sends the root piece to
 * TryParseEnvFolder or ParseEnvironmentVariables. It then expands the remaining pieces and rejoins
 * them with Path.Combine. Variables are found by regex, de-duplicated, and looked up in user, then
 * process, then machine scope.
 */
namespace JaldaRel.Settings
{
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Linq;
    using System.Text.RegularExpressions;

    internal sealed class FTPathParser
    {
        #region Methods

        /// <summary>
        /// Null or empty input is returned as given. Example: "C:\Logs" has root "C:", which
        /// TryParseEnvFolder leaves unchanged; it becomes "C:\", Combine gives "C:\Logs", and
        /// having no extension it ends as "C:\Logs\".
        /// </summary>
        public static string ParsePath(string path)
        {
            if (string.IsNullOrEmpty(path))
            {
                return path;
            }

            var resultPath = string.Empty;
            // Checked before Trim, so leading spaces stop a share prefix from being detected. For
            // "\\server\share", a backslash is found at index 8, so the prefix is kept; a path
            // with one leading backslash is not a share.
            var pathStartsWithNetworkPath = path.StartsWith(@"\\") && path.IndexOf(@"\", 2,
                StringComparison.Ordinal) > -1;
            path = path.Trim(); // trim it to be sure that there are no spaces in the beginning or end
            // Empty pieces are dropped, so a share path's leading backslashes vanish here and are
            // restored with the root part below.
            IList<string> splittedPath = path.Split(new[] { @"\" }, StringSplitOptions.RemoveEmptyEntries).ToList();
            var index = 0;
            foreach (var part in splittedPath)
            {
                // The post-increment makes only the first piece take the root branch.
                if (index++ == 0)
                {
                    // root part, should be '%env%' or 'C:'
                    if (!IsEnvironmentVariable(part))
                    {
                        resultPath = TryParseEnvFolder(part);
                    }
                    else
                    {
                        resultPath = Path.Combine(resultPath, ParseEnvironmentVariables(part));
                    }

                    // A local root such as "C:" needs its backslash, because Path.Combine("C:",
                    // "x") gives the drive-relative "C:x". A share root instead gets its two
                    // leading backslashes back.
                    if (pathStartsWithNetworkPath)
                    {
                        resultPath = @"\\" + resultPath;
                    }
                    else
                    {
                        resultPath += @"\";
                    }
                }
                else
                {
                    // Path.Combine drops everything before a piece that expands to a rooted path.
                    resultPath = Path.Combine(resultPath, ParseEnvironmentVariables(part));
                }

                if (string.IsNullOrEmpty(resultPath))
                {
                    break;
                }
            }

            // The extension test uses the trimmed input, so "C:\Logs\app.log" gets no trailing
            // backslash.
            if (!resultPath.EndsWith(@"\", StringComparison.InvariantCultureIgnoreCase)
                && !Path.HasExtension(path))
            {
                resultPath += @"\";
            }

            return string.IsNullOrEmpty(resultPath) ? path : resultPath;
        }

        private static string ParseEnvironmentVariables(string parsable)
        {
            var result = parsable;

            // Each distinct %name% is replaced at every place it occurs.
            var environmentalVariables = RemoveDuplicates(ParseEnvironmentalVariable(parsable));
            foreach (var variable in environmentalVariables)
            {
                var cleanVarName = variable.Replace("%", string.Empty);
                var value = Environment.GetEnvironmentVariable(cleanVarName, EnvironmentVariableTarget.User);
                if (string.IsNullOrEmpty(value))
                {
                    value = Environment.GetEnvironmentVariable(cleanVarName);
                }

                if (string.IsNullOrEmpty(value))
                {
                    value = Environment.GetEnvironmentVariable(cleanVarName, EnvironmentVariableTarget.Machine);
                }

                // A variable found in no scope stays in the text literally, percent signs
                // included.
                if (!string.IsNullOrEmpty(value))
                {
                    result = result.Replace(variable, value);
                }
            }

            return string.IsNullOrEmpty(result) ? parsable : result;
        }

        private static string TryParseEnvFolder(string part)
        {
            // The pattern can match an empty string, so the whole match is a keyword only when the
            // part begins with one. For "C:" the match is empty and the part comes back unchanged.
            // AppDataLocal comes before AppData so that the longer name is matched whole.
            var rx = new Regex(
                ".*?(Documents)?.*?(Music)?.*?(Pictures)?.*?(Downloads)?.*?(AppDataLocal)?.*?(AppData)?.*?(Desktop)?.*?",
                RegexOptions.Singleline | RegexOptions.IgnoreCase);

            string matched;
            var m = rx.Match(part);
            if (m.Success)
            {
                matched = m.Groups[0].Value;
            }
            else
            {
                return part;
            }

            // Non-empty text that fits no case is left as it is.
            switch (matched.ToLower())
            {
                case "documents":
                    matched = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    break;
                case "music":
                    matched = Environment.GetFolderPath(Environment.SpecialFolder.MyMusic);
                    break;
                case "pictures":
                    matched = Environment.GetFolderPath(Environment.SpecialFolder.MyPictures);
                    break;
                case "downloads":
                    var profile = Environment.GetEnvironmentVariable("USERPROFILE", EnvironmentVariableTarget.User);
                    if (string.IsNullOrEmpty(profile))
                    {
                        profile = Environment.GetEnvironmentVariable("USERPROFILE");
                    }

                    if (string.IsNullOrEmpty(profile))
                    {
                        profile = Environment.GetEnvironmentVariable("USERPROFILE", EnvironmentVariableTarget.Machine);
                    }

                    // Without any USERPROFILE value, the result is the relative name "Downloads".
                    matched = !string.IsNullOrEmpty(profile) ? Path.Combine(profile, "Downloads") : "Downloads";
                    break;
                case "appdata":
                    matched = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
                    break;
                case "appdatalocal":
                    matched = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                    break;
                case "desktop":
                    matched = Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory);
                    break;
            }

            return string.IsNullOrEmpty(matched) ? part : matched;
        }

        private static bool IsEnvironmentVariable(string s)
        {
            // True only when the whole piece is wrapped in percent signs with no characters from
            // the excluded set between them. For example, "%APPDATA%" passes and "C:" does not.
            return new Regex(@"^[%]{1}[^<>:""/\|?*\^\\]+[%]{1}$").IsMatch(s);
        }

        private static IEnumerable<string> ParseEnvironmentalVariable(string s)
        {
            // Names made only of letters and digits are found. A name with other characters, such
            // as an underscore, is not expanded.
            return
                new Regex(@"%[a-zA-Z0-9]+%", RegexOptions.Compiled | RegexOptions.IgnorePatternWhitespace | RegexOptions.IgnoreCase)
                    .Matches(s).Cast<Match>().Select(m => m.Value).ToList();
        }

        /// <summary>
        /// Keeps the first occurrence of each string in input order. The comparison is
        /// case-sensitive, so "%temp%" and "%TEMP%" both stay.
        /// </summary>
        private static IEnumerable<string> RemoveDuplicates(IEnumerable<string> inputList)
        {
            var dictionary = new Dictionary<string, int>();
            var result = new List<string>();

            foreach (var s in inputList)
            {
                if (!dictionary.ContainsKey(s))
                {
                    dictionary.Add(s, 0);
                    result.Add(s);
                }
            }

            return result;
        }
        #endregion
    }
}
