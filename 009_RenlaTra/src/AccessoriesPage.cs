using System;

namespace RenlaTra
{
    class AccessoriesPage
    {

        /// <summary>
        /// Get the app product name by first checking if it is a contained within my list of product names
        /// </summary>
        /// <returns>The product name to use</returns>
        public string GetAccessoriesPageProductName(string productName)
        {
            // Strips whitespace and lower-cases the name so that, for example, "EliteBook 8440p"
            // matches the token "elitebook8440p". A null name makes Regex.Replace throw, which
            // returns an empty string and selects the default page.
            try
            {
                productName = System.Text.RegularExpressions.Regex.Replace(productName, @"\s", ""); //remove all whitespaces
                productName = productName.ToLower();
                if (!string.IsNullOrEmpty(productName))
                {
                    Systems list = new Systems();
                    for (int i = 0; i < list.Platforms.Count; i++)
                    {
                        // A substring match lets suffixes such as "Notebook PC" in the full name
                        // still match. Only the first hit in list order is returned.
                        if (productName.Contains(list.Platforms[i]))
                        {
                            return list.Platforms[i];
                        }
                    }
                    return "";

                }
                return "";
            }
            catch (Exception)
            {
                return "";
            }
        }
    }
}
