/*
 * Makes a name unique against a list by appending the lowest free counter.
 */
using System.Collections.Generic;

namespace JaldaRel.Helpers
{
    public static class NameHelper
    {
        public static string GetIndexedName(string originalName, List<string> comparedToList)
        {
            string newName = originalName;

            int index = 0;
            // For "a" with list {a, a1} this returns "a2"; Contains is case-sensitive.
            while (comparedToList.Contains(newName))
            {
                index++;
                newName = string.Concat(originalName, index);
            }

            return newName;
        }
    }
}
