using System.Collections.Generic;

using Microsoft.VisualBasic.CompilerServices;

[StandardModule]
internal sealed class ArrayConverter
{
    internal static List<T> ToList<T>(T[] array)
    {
        List<T> resFromList;
        if (array != null)
        {
            resFromList = new List<T>(array);
        }
        else
        {
            resFromList = new List<T>();
        }

        return resFromList;
    }
}
