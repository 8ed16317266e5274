/*
 * Builds input-method status-bar images from skin PNG files under the install directory's Skin
 * folder, and falls back to embedded resources for single icons. GetStatusItemList checks a
 * comma-separated order string, and CreateStatusItem turns it into StatusItem values.
 * GetIMEStatusBarImage lays those values out left to right as 27-pixel icons and then appends the
 * Preference icon and, when present, the EndButton image. GetStatusBarIcon caches each icon it
 * loads in a static dictionary keyed by skin and icon name, and that dictionary is only ever added
 * to. Load errors are logged through FileLogController and replaced by a blank image or a
 * placeholder.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Diagnostics;
using CSharpShareCode;

namespace  Go9Resources
{
    /// <summary>
    /// Image提供類別。
    /// </summary>
    public class IconProvider
    {
        /// <summary>状態列書筆的圖示。</summary>
        public enum StatusBarIconInfo : int
        {
            /// <summary>[logo]新的輸入法圖示。</summary>
            NewLogo = 0,
            /// <summary>[logo1+]新的輸入法圖示(有新版本subIcon)。</summary>
            NewLogo1 = 1,
            /// <summary>[background]新的背景圖。</summary>
            NewBackground = 2,
            /// <summary>[ch/en]中文、英文。</summary>
            NewCH = 3,
            /// <summary>[ch/en]中文、英文。</summary>
            NewEn = 4,
            /// <summary>[trad/simp]繁體。</summary>
            NewTrad = 5,
            /// <summary>[trad/simp]簡體。</summary>
            NewSimp = 6,
            /// <summary>[setting]新的設定圖示。</summary>
            NewOption = 7,
            /// <summary>[lux]符號輸入。</summary>
            NewSymbol = 8,
            /// <summary>[lux]單字輸入。</summary>
            NewShortCode = 9,
            /// <summary>[half/full]半形。</summary>
            NewHalf = 10,
            /// <summary>[half/full]全形。</summary>
            NewFull = 11,
            /// <summary>[zhuyin,cang,hsu]注音。</summary>
            NewZhuyin = 12,
            /// <summary>[zhuyin,cang,hsu]倉頡。</summary>
            NewCangjie = 13,
            /// <summary>[zhuyin,cang,hsu]許氏。</summary>
            NewHsu = 14,
            /// <summary>[zhuyin,cang,hsu]口字。</summary>
            NewST = 15,
            /// <summary>[zhuyin,cang,hsu]李中華。</summary>
            NewHen = 16,
            /// <summary>[zhuyin,cang,hsu]王安國。</summary>
            NewTon = 17,
            /// <summary>[zhuyin,cang,hsu]倚天輸入法。</summary>
            NewEten = 18,
            /// <summary>[zhuyin,cang,hsu]倚天26鍵輸入法。</summary>
            NewEten26 = 19,
            /// <summary>[double]輸出型態，繁體王安國。</summary>
            NewOutput_TradTon = 20,
            /// <summary>[double]輸出型態，繁體李中華。</summary>
            NewOutput_TradHan = 21,
            /// <summary>[double]輸出型態，繁體注音。</summary>
            NewOutput_TradZh = 22,
            /// <summary>[double]輸出型態，簡體王安國。</summary>
            NewOutput_SimpTon = 23,
            /// <summary>[double]輸出型態，簡體李中華。</summary>
            NewOutput_SimpHan = 24,
            /// <summary>[double]輸出型態，簡體注音。</summary>
            NewOutput_SimpZh = 25,
            /// <summary>[tts Switch]朗讀切換，文件。</summary>
            NewTTSDoc = 26,
            /// <summary>[tts Switch]朗讀切換，句型。</summary>
            NewTTSTypeSyn = 27,
            /// <summary>[double]輸出型態，點字。</summary>
            NewOutput_Braille = 28,
            /// <summary>[tri]輸出型態，注音。</summary>
            NewOutput_Zhuyin = 29,
            /// <summary>[tri]輸出型態，王。</summary>
            NewOutput_Ton = 30,
            /// <summary>[tri]輸出型態，李。</summary>
            NewOutput_Han = 31,
            /// <summary>[tri]輸出型態，簡體注音。</summary>
            NewSuCheng = 32,
            /// <summary>[double]輸出型態，繁體王安國選擇模式。</summary>
            NewOutput_TradTon_O = 33,
            /// <summary>[double]輸出型態，繁體李中華選擇模式。</summary>
            NewOutput_TradHan_O = 34,
            /// <summary>[double]輸出型態，繁體注音選擇模式。</summary>
            NewOutput_TradZh_O = 35,
            /// <summary>[double]輸出型態，簡體王安國選擇模式。</summary>
            NewOutput_SimpTon_O = 36,
            /// <summary>[double]輸出型態，簡體李中華選擇模式。</summary>
            NewOutput_SimpHan_O = 37,
            /// <summary>[double]輸出型態，簡體注音選擇模式。</summary>
            NewOutput_SimpZh_O = 38,
            /// <summary>[tts Switch]朗讀切換，文件選擇模式。</summary>
            NewTTSDoc_O = 39,
            /// <summary>[tts Switch]朗讀切換，句型選擇模式。</summary>
            NewTTSTypeSyn_O = 40,
            /// <summary>[double]輸出型態，點字選擇模式。</summary>
            NewOutput_Braille_O = 41,
            /// <summary>[logo]新的輸入法圖示(滑鼠按下去)。</summary>
            NewLogo_O = 42,
            /// <summary>[logo1+]新的輸入法圖示(滑鼠按下去)(有新版本subIcon)。</summary>
            NewLogo1_O = 43,
            /// <summary>[background]新的背景圖(滑鼠按下去)。</summary>
            NewBackground_O = 44,
            /// <summary>[ch/en]中文、英文(滑鼠按下去)。</summary>
            NewCH_O = 45,
            /// <summary>[ch/en]中文、英文(滑鼠按下去)。</summary>
            NewEn_O = 46,
            /// <summary>[trad/simp]繁體(滑鼠按下去)。</summary>
            NewTrad_O = 47,
            /// <summary>[trad/simp]簡體(滑鼠按下去)。</summary>
            NewSimp_O = 48,
            /// <summary>[setting]新的設定圖示(滑鼠按下去)。</summary>
            NewOption_O = 49,
            /// <summary>[lux]符號輸入(滑鼠按下去)。</summary>
            NewSymbol_O = 50,
            /// <summary>[lux]單字輸入(滑鼠按下去)。</summary>
            NewShortCode_O = 51,
            /// <summary>[half/full]半形(滑鼠按下去)。</summary>
            NewHalf_O = 52,
            /// <summary>[half/full]全形(滑鼠按下去)。</summary>
            NewFull_O = 53,
            /// <summary>[zhuyin,cang,hsu]注音(滑鼠按下去)。</summary>
            NewZhuyin_O = 54,
            /// <summary>[zhuyin,cang,hsu]倉頡(滑鼠按下去)。</summary>
            NewCangjie_O = 55,
            /// <summary>[zhuyin,cang,hsu]許氏(滑鼠按下去)。</summary>
            NewHsu_O = 56,
            /// <summary>[zhuyin,cang,hsu]口字(滑鼠按下去)。</summary>
            NewST_O = 57,
            /// <summary>[zhuyin,cang,hsu]李中華(滑鼠按下去)。</summary>
            NewHen_O = 58,
            /// <summary>[zhuyin,cang,hsu]王安國(滑鼠按下去)。</summary>
            NewTon_O = 59,
            /// <summary>[zhuyin,cang,hsu]倚天輸入法(滑鼠按下去)。</summary>
            NewEten_O = 60,
            /// <summary>[zhuyin,cang,hsu]倚天26鍵輸入法(滑鼠按下去)。</summary>
            NewEten26_O = 61,
            /// <summary>[tri]輸出型態，注音(滑鼠按下去)。</summary>
            NewOutput_Zhuyin_O = 62,
            /// <summary>[tri]輸出型態，王。</summary>
            NewOutput_Ton_O = 63,
            /// <summary>[tri]輸出型態，李。</summary>
            NewOutput_Han_O = 64,
            /// <summary>[tri]輸出型態，簡體注音(滑鼠按下去)。</summary>
            NewSuCheng_O = 65,
            /// <summary>[未定義]未定義的圖示編號。</summary>
            UndefineIconInfo = 66,
        };

        /// <summary> 状態列項目代號。</summary>
        public enum StatusItem : uint
        {
            /// <summary>[logo]。</summary>
            Logo = 0,
            /// <summary>[ch/en]中文、英文。</summary>
            ZhEn = 1,
            /// <summary>[half/full]半形/全形。</summary>
            EngFuHa = 2,
            /// <summary>[trad/simp]繁/簡。</summary>
            OutputType = 3,
            /// <summary>[lux]符號/單字。</summary>
            Symbol = 4,
            /// <summary>[tts Switch]朗讀開關。</summary>
            TTSDoc = 5,
            /// <summary>[ShortCode]單字捷徑開關</summary>
            ShortCode = 6,
            /// <summary>[zhuyin,cang,hsu]。</summary>
            IMEType = 7,
            /// <summary>[setting]設定。</summary>
            Preference = 8,
            /// <summary>[BackGround]背景。</summary>
            EndButton = 9,
            /// <summary>[未定義]。</summary>
            Undefined = 99,
        };

        /// <summary>
        /// Lists every StatusItem value from Logo to EndButton once; GetStatusItemList falls back
        /// to this order whenever any entry in the given string is rejected.
        /// </summary>
        public const string DEFAULT_STATUS_ICON_ORDER = "0,1,2,3,4,5,6,7,8,9";

        /// <summary>
        /// 内置Resource的图片扩充名称。
        /// </summary>
        public const string SKIN_EXT_NAME = "_U";

        /// <summary>
        /// 取得輸入法廠商提供的CopyRight圖檔。
        /// </summary>
        public static Image GetCopyRightImage
        {
            get { return Go9Resources.Properties.Resources.copyright10_U; }
        }

        /// <summary>
        /// Returns the mouse-over variant when isMouseOver is true, and the normal image otherwise.
        /// </summary>
        public static Image getRegisterImage(bool isMouseOver = false)
        {
            return (isMouseOver) ? Go9Resources.Properties.Resources.register_o : Go9Resources.Properties.Resources.register;
        }

        /// <summary>
        /// Cache for GetStatusBarIcon, keyed by the skin name concatenated with the enum member
        /// name, for example "Blue" + "NewCH" gives "BlueNewCH"; it is created on first use, and
        /// each cached Bitmap is handed to every later caller.
        /// </summary>
        private static Dictionary<string, Bitmap> m_ctrlImageBufferList;

        /// <summary>
        /// 取得DefaultCaretBg。
        /// </summary>
        public static Image GetDefaultCaretBg
        {
            get { return Go9Resources.Properties.Resources.DefaultCaretBg; }
        }

		/// <summary>
		/// 取得各輸入法指定狀態表Item。
		/// </summary>
		/// <param name="Itemindex">狀態表id</param>
        /// <returns></returns>
        public static StatusItem GetStatusItemByIndex(string Itemindex)
        {
            uint index = 0;
            // uint.TryParse rejects negative, non-numeric, empty and null text, and all of these
            // map to Undefined.
            if (uint.TryParse(Itemindex, out index))
            {
                return GetStatusItemByIndex(index);
            }
            else
            {
                return StatusItem.Undefined;
            }
        }

        /// <summary>
        /// 取得各輸入法指定狀態表Item。
        /// </summary>
        /// <param name="index">狀態表id</param>
        /// <returns></returns>
        public static StatusItem GetStatusItemByIndex(uint index)
        {
            // The uint argument matches the enum's underlying type, so IsDefined can compare it;
            // values 10 to 98 and values above 99 give Undefined, and 99 gives Undefined because
            // that is its own value.
            if (Enum.IsDefined(typeof(StatusItem), index))
                return (StatusItem)index;
            else //不為定義的項目
                return StatusItem.Undefined;
        }

        /// <summary>
        /// 取得狀態表順序。
        /// 會以資料設定傳出狀態表的資料結構。
        /// </summary>
        /// <param name="statusInfo">狀態表順序字串。</param>
        /// <returns>List結構的狀態表排列方式。</returns>
        public static List<StatusItem> GetStatusItemList(string statusInfo)
        {
            string[] items;
            int itemInt = -1;
            bool hasError = false;

            // Empty entries are dropped, so "0,,1," yields two items and "" yields an empty list
            // without any error; a null statusInfo throws here, outside the try.
            items = statusInfo.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);

            foreach (string item in items)
            {
                try
                {
                    // The upper bound follows the number of StatusItem names less Undefined, so
                    // adding a member raises it. Duplicates are not rejected.
                    if (!int.TryParse(item, out itemInt)
                        || itemInt > Enum.GetNames(typeof(StatusItem)).Length - 2
                        || itemInt < 0)
                    {
                        // With eleven names, the bound is 9, so "0" to "9" pass, while "10", "-1"
                        // or "x" set the error flag.
                        hasError = true;
                        break;
                    }
                }
                catch (Exception)
                {
                    hasError = true;
                    break;
                }
            }

            // One bad entry throws away the whole string rather than just that entry, so "0,1,x"
            // becomes the full default order.
            if (hasError)
            {
                statusInfo = DEFAULT_STATUS_ICON_ORDER;
                items = statusInfo.Split(new char[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
            }

            // CreateStatusItem parses again with int.Parse and depends on the check above, or on
            // the default, so that no entry throws.
            return CreateStatusItem(items);
        }

        /// <summary>
        /// On a cache miss, this loads Skin\&lt;skin&gt;\&lt;member name&gt;.png from the install
        /// path if that file exists, and otherwise loads the embedded resource; either result is
        /// cached, so a skin file added later is not seen for a key that is already cached.
        /// </summary>
        public static Bitmap GetStatusBarIcon(string skinName, string go9InstallPath, StatusBarIconInfo sbIconInfo)
        {
            Bitmap bitmap = null;
            FileInfo file;
            if (m_ctrlImageBufferList == null)
                m_ctrlImageBufferList = new Dictionary<string, Bitmap>(32);
            if (!m_ctrlImageBufferList.TryGetValue(skinName + sbIconInfo.ToString(), out bitmap))
            {
                // The file name is the enum member name, so StatusBarIconInfo.NewCH looks for
                // "NewCH.png".
                file = new FileInfo(Path.Combine(go9InstallPath, @"Skin\" + skinName + @"\" + sbIconInfo.ToString() + ".png"));
                if (!file.Exists)
                {
                    bitmap = GetStatusBarIconFromResource(sbIconInfo);
                }
                else
                {
                    // A Bitmap built from a file keeps that file locked while the Bitmap is alive,
                    // and because it stays in the cache, the skin PNG stays locked for the life of
                    // the process.
                    bitmap = new Bitmap(file.FullName);
                }
                
                // This is reached only after TryGetValue missed, so the key has not been added
                // yet.
                m_ctrlImageBufferList.Add(skinName + sbIconInfo.ToString(), bitmap);
                file = null;
            }
            return bitmap;
        }

        /// <summary>
        /// 取得狀態表圖片。
        /// </summary>
        /// <param name="itemList">狀態表項目排列。</param>
        /// <param name="stringSkinStyle">皮膚。</param>
        /// <returns>狀態表圖片。</returns>
        public static Bitmap GetIMEStatusBarImage(List<StatusItem> itemList, string stringSkinStyle)
        {
            // The result is 378x40 and is returned blank when no skin name is given.
            Bitmap statusBitMap = new Bitmap(378, 40);

            if(string.IsNullOrEmpty(stringSkinStyle))
            {
                return statusBitMap;
            }

            // Every icon is drawn into tempBitmap and copied to the result only at the end. If any
            // skin file is missing, Image.FromFile throws, the error is logged, and the caller
            // gets the whole 378x40 image blank.
            try
            {
                string skinName = stringSkinStyle;
                string go9InstallPath = Go9.GetGoing9InstallDir();
                string skinPath;
                // The working strip is 324x27. With all ten items, eight regular icons sit at x=1
                // to x=190, Preference at 8*27+1=217, and the end image at 9*27+1=244, 21 pixels
                // wide, reaching x=265.
                Bitmap tempBitmap = new Bitmap(324, 27);
                // Only the top-left 27x27 of each source image is copied.
                Rectangle sourceIcon = new Rectangle(0, 0, 27, 27);
                Rectangle target = new Rectangle(0, 0, 27, 27);
                Graphics g = Graphics.FromImage(tempBitmap);
                Image sourceImage = null;

                //圖型初始位置
                target = new Rectangle(1, 0, 27, 27);

                bool isEnd = false;
                int count = 0;
                foreach (var item in itemList)
                {
                    // EndButton and Preference are skipped here and drawn after the loop, so they
                    // end up on the right whatever their position in itemList, and Preference is
                    // drawn even if the list leaves it out.
                    if(item == StatusItem.EndButton)
                    {
                        isEnd = true;
                    }
                    else if(item == StatusItem.Preference)
                    {

                    }
                    else
                    {
                        // The first icon lands at x=1, the third at 2*27+1=55.
                        target = new Rectangle(count++ * 27 + 1, 0, 27, 27);
                        switch (item)
                        {
                            case StatusItem.Logo:
                            case StatusItem.ZhEn:
                            case StatusItem.EngFuHa:
                            case StatusItem.OutputType:
                            case StatusItem.Symbol:
                            case StatusItem.TTSDoc:
                            case StatusItem.ShortCode:
                            case StatusItem.IMEType:
                                // For example, ZhEn resolves to Skin\<skin>\NewCH.png under the
                                // install directory.
                                skinPath = Path.Combine(go9InstallPath, @"Skin\" + skinName + @"\" + GetStatusBarIconFileName(item));
                                sourceImage = Image.FromFile(skinPath);
                                break;
                        }

                        // An item outside the switch, such as Undefined, leaves sourceImage null;
                        // its slot was still counted, so a blank 27-pixel gap remains.
                        if(sourceImage != null)
                        {
                            g.DrawImage(sourceImage, target, sourceIcon, GraphicsUnit.Pixel);
                            // Disposing right after drawing releases the file lock that
                            // Image.FromFile holds.
                            sourceImage.Dispose();
                            sourceImage = null;
                        }
                    }
                }

                // Preference takes the slot after the last regular icon, and the post-increment
                // leaves count pointing at the slot for the end image.
                target = new Rectangle(count++ * 27 + 1, 0, 27, 27);
                skinPath = Path.Combine(go9InstallPath, @"Skin\" + skinName + @"\" + GetStatusBarIconFileName(StatusItem.Preference));
                sourceImage = Image.FromFile(skinPath);

                g.DrawImage(sourceImage, target, sourceIcon, GraphicsUnit.Pixel);
                sourceImage.Dispose();

                if(isEnd)
                {
                    // The end image's 27-pixel-wide source is scaled into a 21-pixel-wide target,
                    // because DrawImage stretches the source rectangle to fit the destination.
                    target = new Rectangle(count * 27 + 1, 0, 21, 27);
                    skinPath = Path.Combine(go9InstallPath, @"Skin\" + skinName + @"\" + GetStatusBarIconFileName(StatusItem.EndButton));
                    sourceImage = Image.FromFile(skinPath);

                    g.DrawImage(sourceImage, target, sourceIcon, GraphicsUnit.Pixel);
                    sourceImage.Dispose();
                                                                    
                }

                g.Dispose();
                g = Graphics.FromImage(statusBitMap);
                // The strip is drawn at offset (3,3), so it fills rows 3 to 29 and columns 3 to
                // 326 of the result.
                g.DrawImage(tempBitmap, 3, 3);
                g.Dispose();
                tempBitmap.Dispose();
            }
            catch (Exception err)
            {
                // Nothing has been drawn into statusBitMap yet when an exception arrives, so the
                // caller receives it blank; the record goes to "going9.log" under TargetFolder.
                CSharpShareCode.FileLogController.WriteToErrLog("GetIMEStatusBarImage", err);
            }

            return statusBitMap;
        }

        /// <summary>
        /// These names equal the matching StatusBarIconInfo member names plus ".png", so
        /// GetStatusBarIcon and GetIMEStatusBarImage read the same skin files.
        /// </summary>
        private static string GetStatusBarIconFileName(StatusItem sItem)
        {
            switch (sItem)
            {
                case StatusItem.Logo:
                    return "NewLogo.png";
                case StatusItem.ZhEn:
                    return "NewCH.png";
                case StatusItem.EngFuHa:
                    return "NewHalf.png";
                case StatusItem.OutputType:
                    return "NewTrad.png";
                case StatusItem.Symbol:
                    return "NewSymbol.png";
                case StatusItem.ShortCode:
                    return "NewShortCode.png";
                case StatusItem.IMEType:
                    return "NewZhuyin.png";
                case StatusItem.Preference:
                    return "NewOption.png";
                case StatusItem.EndButton:
                    return "NewBackground.png";
                case StatusItem.TTSDoc:
                    return "NewTTSDoc.png";
                default:
                    // An empty name would make the path point at the skin folder itself, but
                    // GetIMEStatusBarImage never passes a value that reaches this branch.
                    return "";
            }
        }

        private static Bitmap GetStatusBarIconFromResource(StatusBarIconInfo sbIconInfo)
        {
            try
            {
                // The resource name is the enum member name plus "_U", for example "NewCH_U".
                object resource = global::Go9Resources.Properties.Resources.ResourceManager.GetObject(sbIconInfo.ToString() + SKIN_EXT_NAME, Go9Resources.Properties.Resources.Culture);

                //避免讀取原始用來顯示的DllResource,造成要記憶體級數變大。
                if (resource == null)
                {
                    resource = global::Go9Resources.Properties.Resources.NotFoundImg;
                }

                // If the resource is not a Bitmap, the cast throws, the error is logged, and
                // NotFoundImg is returned below.
                return (Bitmap)resource;
            }
            catch (Exception err)
            {
                CSharpShareCode.FileLogController.WriteToErrLog("GetStatusBarIconFromResource", err);
            }

            return Go9Resources.Properties.Resources.NotFoundImg;
        }

        private static List<StatusItem> CreateStatusItem(string[] items)
        {
            List<StatusItem> list = new List<StatusItem>();
            foreach (string item in items)
            {
                // int.Parse throws on non-numeric text, and the cast does not check the range, so
                // callers pass entries already checked by GetStatusItemList.
                list.Add((StatusItem)int.Parse(item));
            }
            return list;
        }
    }
}
