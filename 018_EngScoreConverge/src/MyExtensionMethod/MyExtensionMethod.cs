using System;

namespace MyExtensionMethod
{
    //建立擴充方法
    public static class MyExtensionMethod
    {
        public static string GetExtFileName(this string str)//this 告訴編譯器這是一個擴充方法
        {
            return str.Substring(str.LastIndexOf('.') + 1);

            /*
             LastIndexOf(char對象)::返回指定值在 String 對象中最後一個匹配項的索引位置。

             一個從0開始的整數。如果 value == -1，則沒有匹配項，否則返回匹 配值的索引位置。

             Substring 字符串截取 :
             */
        }
    }
}
