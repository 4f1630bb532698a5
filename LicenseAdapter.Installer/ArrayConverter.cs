using System.Collections.Generic;

using Microsoft.VisualBasic.CompilerServices;

[StandardModule]
internal sealed class ArrayConverter
{
    internal static List<T> ToList<T>(T[] array)
    {
        List<T> list;
        if (array != null)
        {
            list = new List<T>(array);
        }
        else
        {
            list = new List<T>();
        }

        return list;
    }
}
