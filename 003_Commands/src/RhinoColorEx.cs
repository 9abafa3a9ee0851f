/*
 * Defines named, fully opaque Eto colors as public static readonly fields in two static classes
 * declared outside any namespace. Each field is built once by Color.FromArgb from three channel
 * values between 0 and 255 plus an alpha of 255. Nothing in either class reads another field,
 * computes a color or keeps mutable state. SanzoWadaColors holds the large palette, with a
 * Japanese label after almost every entry; RhinoColors holds a single selection color whose
 * channels repeat those of the palette's first entry.
 */
using Rhino;
using Eto.Drawing;


/// <summary>
/// Being static, the class cannot be instantiated and offers only its fields. It has no array,
/// dictionary or name lookup over them, so code that needs the whole palette must list the fields
/// itself or enumerate the public static fields by reflection. No namespace encloses it, so any
/// file in the assembly reaches it as SanzoWadaColors.Name without a using directive.
/// </summary>
public static class SanzoWadaColors
{
    /// <summary>
    /// Eto's four-integer FromArgb takes red, green and blue first and alpha last. Every entry in
    /// this class passes 255 as alpha, and every channel value shown lies between 0 and 255, so a
    /// new entry written the same way stays opaque and in range.
    /// </summary>
    public static readonly Color HermosaPink = Color.FromArgb(255, 179, 240, 255);	//ハームサピンク
    public static readonly Color CorinthianPink = Color.FromArgb(255, 166, 217, 255);	//コリントピンク
    public static readonly Color CameoPink = Color.FromArgb(230, 173, 207, 255);	//カメオピンク
    public static readonly Color Fawn = Color.FromArgb(209, 176, 179, 255);//フォーンピンク
    public static readonly Color LightBrownDrab = Color.FromArgb(176, 134, 153, 255);	//ライトブラウンドラブ
    public static readonly Color CoralRed = Color.FromArgb(255, 115, 153, 255);	//コーラルレッド
    /// <summary>
    /// This is the only entry in the class without a trailing Japanese label. The labels are plain
    /// comments that are never read at runtime, so adding or dropping one does not change any
    /// value.
    /// </summary>
    public static readonly Color FreshColor = Color.FromArgb(255, 120, 140, 255);
    public static readonly Color GrenadinePink = Color.FromArgb(255, 97, 107, 255);	//グルナディンピンク
    public static readonly Color EosinePink = Color.FromArgb(255, 94, 196, 255);	//エオシンピンク
    public static readonly Color SpinelRed = Color.FromArgb(255, 77, 201, 255);	//スピネルレッド
    public static readonly Color OldRose = Color.FromArgb(217, 77, 153, 255);	//オールドローズ
    /// <summary>
    /// Entries with an A or B suffix, here and for GrayishLavender further down, are separate
    /// fields with different channel values, so the suffix must be kept when referring to them.
    /// </summary>
    public static readonly Color EugeniaRedA = Color.FromArgb(237, 61, 102, 255);	//オイゲニアレッドA
    public static readonly Color EugeniaRedB = Color.FromArgb(230, 46, 115, 255);	//オイゲニアレッドB
    public static readonly Color RawSienna = Color.FromArgb(184, 94, 0, 255);	//ローシェンナ
    public static readonly Color VinaceousTawny = Color.FromArgb(199, 67, 0, 255);//ビナスタウニー
    public static readonly Color JasperRed = Color.FromArgb(250, 43, 0, 255);	//ジャスパーレッド
    public static readonly Color SpectrumRed = Color.FromArgb(242, 0, 0, 255);	//スペクトルレッド
    public static readonly Color RedOrange = Color.FromArgb(232, 25, 0, 255);	//レッドオレンジ
    public static readonly Color EtruscanRed = Color.FromArgb(201, 48, 62, 255);	//エトルスカンレッド
    public static readonly Color BurntSienna = Color.FromArgb(169, 52, 0, 255);	//バーントシェンナ
    public static readonly Color OchreRed = Color.FromArgb(167, 55, 75, 255);	//オーカーレッド
    public static readonly Color Scarlet = Color.FromArgb(213, 12, 66, 255);	//スカーレット
    public static readonly Color Carmine = Color.FromArgb(214, 0, 54, 255);	//カーマイン
    public static readonly Color IndianLake = Color.FromArgb(204, 26, 151, 255);	//インディアンレーキ
    public static readonly Color RosolancPurple = Color.FromArgb(179, 25, 171, 255);	//ロゾラン紫
    public static readonly Color PomegranitePurple = Color.FromArgb(185, 0, 120, 255);	//ポミグラナット紫
    public static readonly Color HydrangeaRed = Color.FromArgb(158, 25, 77, 255);	//ハイドレンジア
    public static readonly Color BrickRed = Color.FromArgb(163, 33, 0, 255);	//レンガ色
    public static readonly Color CarmineRed = Color.FromArgb(161, 11, 43, 255);	//カーマインレッド
    public static readonly Color PompeianRed = Color.FromArgb(169, 6, 54, 255);//ポンペイアンレッド
    /// <summary>
    /// Red, like Yellow, Green, Blue, White and Black below, shares its short name with a member of
    /// Eto.Drawing.Colors but is a separate field. Qualify it as SanzoWadaColors.Red: its channels
    /// here are 161, 0 and 69 rather than a full-intensity red.
    /// </summary>
    public static readonly Color Red = Color.FromArgb(161, 0, 69, 255);//レッド
    public static readonly Color Brown = Color.FromArgb(108, 43, 17, 255);	//ブラウン
    public static readonly Color HaysRusset = Color.FromArgb(104, 25, 22, 255);	//ハイズラセット
    public static readonly Color VandykeRed = Color.FromArgb(116, 9, 9, 255);//バンダイクレッド
    public static readonly Color PansyPurple = Color.FromArgb(111, 0, 67, 255);	//パンジー紫
    public static readonly Color PaleBurntLake = Color.FromArgb(115, 15, 31, 255);	//ペールバーントレイク
    public static readonly Color VioletRed = Color.FromArgb(61, 0, 121, 255);	//ヴァイオレット
    public static readonly Color VistorisLake = Color.FromArgb(92, 44, 69, 255);	//ヴィトリスレーキ
    /// <summary>
    /// The fields are static readonly because C# constants cannot have the type Color. As a result,
    /// none of them can serve as an attribute argument, a switch case label or an optional
    /// parameter default, and each use reads the field at runtime.
    /// </summary>
    public static readonly Color SulpherYellow = Color.FromArgb(245, 245, 184, 255);	//サルファーイエロー
    public static readonly Color PaleLemonYellow = Color.FromArgb(255, 245, 158, 255);	//ペールレモンイエロー
    public static readonly Color NaplesYellow = Color.FromArgb(250, 237, 143, 255);	//ナポリイエロー
    public static readonly Color IvoryBuff = Color.FromArgb(235, 217, 153, 255);	//アイボリーバフ
    public static readonly Color SeashellPink = Color.FromArgb(255, 207, 196, 255);	//シーシェルピンク
    public static readonly Color LightPinkishCinnamon = Color.FromArgb(255, 191, 153, 255);	//ライトピンシンナモン
    public static readonly Color PinkishCinnamon = Color.FromArgb(242, 173, 120, 255);	//ピンシンナモン
    public static readonly Color CinnamonBuff = Color.FromArgb(255, 191, 110, 255);	//シナモンバフ
    public static readonly Color CreamYellow = Color.FromArgb(255, 184, 82, 255);	//クリームイエロー
    public static readonly Color GoldenYellow = Color.FromArgb(250, 148, 66, 255);	//ゴールデンイエロー
    public static readonly Color VinaceousCinnamon = Color.FromArgb(245, 153, 148, 255);	//ビナスシンナモン
    public static readonly Color OchraceousSalmon = Color.FromArgb(217, 158, 115, 255);	//オカハレアスサーモン
    public static readonly Color IsabellaColor = Color.FromArgb(195, 165, 92, 255);	//イザベラカラー
    public static readonly Color Maple = Color.FromArgb(194, 151, 90, 255);//メイプル
    public static readonly Color OliveBuff = Color.FromArgb(188, 211, 130, 255);	//オリーブバフ
    public static readonly Color Ecru = Color.FromArgb(192, 180, 144, 255);	//エクリュ
    public static readonly Color Yellow = Color.FromArgb(255, 255, 0, 255);//イエロー
    public static readonly Color LemonYellow = Color.FromArgb(242, 255, 38, 255);	//レモンイエロー
    public static readonly Color ApricotYellow = Color.FromArgb(255, 230, 0, 255);	//アプリコットイエロー
    public static readonly Color PyriteYellow = Color.FromArgb(196, 191, 51, 255);	//パイライトイエロー
    public static readonly Color OliveOcher = Color.FromArgb(209, 189, 25, 255);	//オリーブオーカー
    public static readonly Color YellowOcher = Color.FromArgb(224, 184, 31, 255);	//イエローオーカー
    public static readonly Color OrangeYellow = Color.FromArgb(255, 171, 0, 255);	//オレンジイエロー
    public static readonly Color YellowOrange = Color.FromArgb(255, 140, 0, 255);	//イエローオレンジ
    public static readonly Color ApricotOrange = Color.FromArgb(255, 115, 64, 255);	//アプリコットオレンジ
    public static readonly Color Orange = Color.FromArgb(255, 82, 0, 255);	//オレンジ
    public static readonly Color PeachRed = Color.FromArgb(255, 51, 25, 255);	//ピーチ
    public static readonly Color EnglishRed = Color.FromArgb(222, 69, 0, 255);	//イングリッシュレッド
    public static readonly Color CinnamonRufous = Color.FromArgb(194, 97, 44, 255);	//シナモンラフ
    public static readonly Color OrangeRufous = Color.FromArgb(192, 82, 0, 255);	//オレンジラフ
    public static readonly Color SulphineYellow = Color.FromArgb(186, 166, 0, 255);	//サルフィンイエロー
    public static readonly Color Khaki = Color.FromArgb(182, 132, 0, 255);	//カーキー
    public static readonly Color CitronYellow = Color.FromArgb(166, 212, 13, 255);	//シトロンイエロー
    public static readonly Color BuffyCitrine = Color.FromArgb(136, 141, 42, 255);	//バフィーシトリン
    public static readonly Color DarkCitrine = Color.FromArgb(126, 135, 67, 255);	//ダークシトリン
    public static readonly Color LightGrayishOlive = Color.FromArgb(118, 132, 78, 255);	//ライトグレイッシュオリーブ
    public static readonly Color KrongbergsGreen = Color.FromArgb(117, 146, 67, 255);//クロングバルグ緑
    public static readonly Color Olive = Color.FromArgb(113, 134, 0, 255);	//オリーブ
    public static readonly Color OrangeCitrine = Color.FromArgb(140, 101, 16, 255);	//オレンジシトリン
    public static readonly Color SudanBrown = Color.FromArgb(155, 83, 72, 255);	//スーダンブラウン
    public static readonly Color OliveGreen = Color.FromArgb(88, 119, 30, 255);	//オリーブグリーン
    public static readonly Color LightBrownishOlive = Color.FromArgb(112, 105, 52, 255);	//ライトブラウニッシュオリーブ
    public static readonly Color DeepGrayishOlive = Color.FromArgb(80, 84, 35, 255);	//ディープグレイッシュオリーブ
    public static readonly Color PaleRawUmber = Color.FromArgb(94, 64, 23, 255);	//ペールローアンバー
    public static readonly Color Sepia = Color.FromArgb(80, 61, 0, 255);//セピア
    public static readonly Color MadderBrown = Color.FromArgb(101, 19, 0, 255);	//マダーブラウン
    public static readonly Color MarsBrownTobacco = Color.FromArgb(82, 32, 0, 255);	//マースブラウンタバコ
    public static readonly Color VandykeBrown = Color.FromArgb(54, 35, 4, 255);//ヴァンダイクブラウン
    /// <summary>
    /// With field initializers and no static constructor, the runtime builds every field of the
    /// class no later than the first read of any one of them. No initializer reads another field,
    /// so reordering or inserting entries cannot change any value.
    /// </summary>
    public static readonly Color TurquoiseGreen = Color.FromArgb(181, 255, 194, 255);	//ターコイズグリーン
    public static readonly Color GlaucousGreen = Color.FromArgb(179, 232, 194, 255);	//グラウコスグリーン
    public static readonly Color DarkGreenishGlaucous = Color.FromArgb(179, 217, 163, 255);	//ダークグリーニッシュグラウコス
    public static readonly Color YellowGreen = Color.FromArgb(166, 255, 71, 255);	//イエローグリーン
    public static readonly Color LightGreenYellow = Color.FromArgb(189, 242, 38, 255);	//ライトグリーンイエロー
    public static readonly Color NightGreen = Color.FromArgb(122, 255, 0, 255);//ナイトグリーン
    public static readonly Color OliveYellow = Color.FromArgb(153, 179, 51, 255);	//オリーブイエロー
    public static readonly Color ArtemesiaGreen = Color.FromArgb(101, 169, 143, 255);	//アルテメシアグリーン
    public static readonly Color AndoverGreen = Color.FromArgb(92, 138, 115, 255);	//アンドヴァーグリーン
    public static readonly Color RainetteGreen = Color.FromArgb(133, 184, 87, 255);	//レイネットグリーン
    public static readonly Color PistachioGreen = Color.FromArgb(86, 170, 105, 255);	//ピスタチオグリーン
    public static readonly Color SeaGreen = Color.FromArgb(51, 255, 125, 255);	//シーグリーン
    public static readonly Color BenzolGreen = Color.FromArgb(0, 217, 115, 255);	//ビンゾルグリーン
    public static readonly Color LightPorcelainGreen = Color.FromArgb(35, 193, 124, 255);	//ライトポーセリングリーン
    /// <summary>
    /// Green is (64, 201, 69), not a pure green, so swapping it for a similarly named Eto color
    /// changes what is drawn.
    /// </summary>
    public static readonly Color Green = Color.FromArgb(64, 201, 69, 255);//グリーン
    public static readonly Color DullViridianGreen = Color.FromArgb(25, 204, 51, 255);	//ダルヴィリジャングリーン
    public static readonly Color OilGreen = Color.FromArgb(110, 169, 0, 255);	//オイルグリーン
    public static readonly Color DiamineGreen = Color.FromArgb(27, 142, 19, 255);	//ダイアミングリーン
    public static readonly Color CossackGreen = Color.FromArgb(50, 142, 19, 255);	//コサックグリーン
    public static readonly Color LincolnGreen = Color.FromArgb(64, 84, 22, 255);	//リンカングリーン
    public static readonly Color BlackishOlive = Color.FromArgb(50, 78, 42, 255);	//ブラキッシュオリーブ
    public static readonly Color DeepSlateOlive = Color.FromArgb(23, 39, 19, 255);	//ディープスレートオリーブ
    public static readonly Color NileBlue = Color.FromArgb(191, 255, 230, 255);	//ナイルブルー
    public static readonly Color PaleKingsBlue = Color.FromArgb(171, 245, 237, 255);	//ペールキングスブルー
    public static readonly Color LightGlaucousBlue = Color.FromArgb(166, 230, 219, 255);	//ライトグラウカスブルー
    public static readonly Color SalviaBlue = Color.FromArgb(150, 191, 230, 255);	//サルビアブルー
    public static readonly Color CobaltGreen = Color.FromArgb(148, 255, 148, 255);	//コバルトグリーン
    public static readonly Color CalamineBlue = Color.FromArgb(128, 255, 204, 255);	//カラミンブルー
    public static readonly Color VeniceGreen = Color.FromArgb(107, 255, 179, 255);	//バネチアングリーン
    public static readonly Color CerulianBlue = Color.FromArgb(41, 189, 173, 255);	//セルリアンブルー
    public static readonly Color PeacockBlue = Color.FromArgb(0, 207, 145, 255);	//ピーコックブルー
    public static readonly Color GreenBlue = Color.FromArgb(45, 188, 148, 255);	//グリーンブルー
    public static readonly Color OlympicBlue = Color.FromArgb(79, 143, 230, 255);	//オリンピックブルー
    /// <summary>
    /// Blue is (13, 117, 255). All fields here are Eto.Drawing.Color, a type separate from
    /// System.Drawing.Color, so APIs that take the latter need a conversion before they can use
    /// these values.
    /// </summary>
    public static readonly Color Blue = Color.FromArgb(13, 117, 255, 255);	//ブルー
    public static readonly Color AntwarpBlue = Color.FromArgb(0, 138, 161, 255);	//アントワープブルー
    public static readonly Color HelvetiaBlue = Color.FromArgb(0, 87, 186, 255);	//ヘルベチアブルー
    public static readonly Color DarkMediciBlue = Color.FromArgb(65, 119, 119, 255);	//ダークメジチブルー
    public static readonly Color DuskyGreen = Color.FromArgb(0, 89, 46, 255);	//ダスキーグリーン
    public static readonly Color DeepLyonsBlue = Color.FromArgb(0, 36, 204, 255);	//ディープライオンスブルー
    public static readonly Color VioletBlue = Color.FromArgb(32, 45, 133, 255);	//バイオレットブルー
    public static readonly Color VandarPoelsBlue = Color.FromArgb(0, 62, 131, 255);	//バンダーポエルスブルー
    public static readonly Color DarkTyrianBlue = Color.FromArgb(13, 43, 82, 255);	//ダークチリアンブルー
    public static readonly Color DullVioletBlack = Color.FromArgb(6, 0, 79, 255);	//ダルヴァイオレットブラック
    public static readonly Color DeepIndigo = Color.FromArgb(0, 8, 49, 255);	//ディープインディゴ
    public static readonly Color DeepSlateGreen = Color.FromArgb(15, 38, 31, 255);	//ディープスレートグリーン
    /// <summary>
    /// GrayishLavenderA and GrayishLavenderB carry the same Japanese label yet hold different
    /// channels, so the label alone cannot tell which field a color came from; only the field name
    /// distinguishes them.
    /// </summary>
    public static readonly Color GrayishLavenderA = Color.FromArgb(184, 184, 255, 255);	//グレイッシュラベンダー
    public static readonly Color GrayishLavenderB = Color.FromArgb(191, 171, 204, 255);	//グレイッシュラベンダー
    public static readonly Color LaeliaPink = Color.FromArgb(204, 133, 209, 255);	//レーリアピンク
    public static readonly Color Lilac = Color.FromArgb(184, 117, 235, 255);//リラック
    public static readonly Color EupatoriumPurple = Color.FromArgb(191, 54, 224, 255);	//ユーパトリウム
    public static readonly Color LightMauve = Color.FromArgb(145, 97, 242, 255);	//ライトモーブ
    public static readonly Color AconiteViolet = Color.FromArgb(156, 82, 242, 255);	//アコナイトバイオレット
    public static readonly Color DullBlueViolet = Color.FromArgb(110, 102, 212, 255);	//ダルブルーバイオレット
    public static readonly Color DarkSoftViolet = Color.FromArgb(77, 82, 222, 255);	//ダークソフトバイオレット
    public static readonly Color BlueViolet = Color.FromArgb(71, 51, 255, 255);	//ブルーバイオレット
    public static readonly Color PurpleDrab = Color.FromArgb(117, 66, 96, 255);	//パープルドラブ
    public static readonly Color DeepVioletPlumbeous = Color.FromArgb(92, 114, 135, 255);	//ディープバイオレットプランべアス
    public static readonly Color VeroniaPurple = Color.FromArgb(126, 48, 117, 255);	//ベロニア紫
    public static readonly Color DarkSlatePurple = Color.FromArgb(83, 34, 92, 255);	//ダークスレート紫
    public static readonly Color TaupeBrown = Color.FromArgb(107, 46, 99, 255);	//ピンク
    public static readonly Color VioletCarmine = Color.FromArgb(83, 23, 69, 255);	//ヴァオレにカルミナ
    public static readonly Color Violet = Color.FromArgb(38, 25, 209, 255);	//紫
    public static readonly Color RedViolet = Color.FromArgb(52, 0, 163, 255);	//レッドバイオレット
    public static readonly Color CotingaPurple = Color.FromArgb(52, 0, 89, 255);	//コティンガパープル
    public static readonly Color DuskyMadderViolet = Color.FromArgb(45, 0, 96, 255);	//バスキーマダーバイオレット
    /// <summary>
    /// White and Black are the two extremes of the palette, with every channel at 255 and every
    /// channel at 0. Unlike Red, Green or Blue in this class, they match the exact values their
    /// names suggest.
    /// </summary>
    public static readonly Color White = Color.FromArgb(255, 255, 255, 255);//ホワイト
    public static readonly Color NeutralGray = Color.FromArgb(181, 209, 204, 255);	//ニュートラルグレイ
    public static readonly Color MineralGray = Color.FromArgb(159, 194, 178, 255);	//ミネラルグレイ
    public static readonly Color WarmGray = Color.FromArgb(156, 178, 158, 255);	//ウォームグレイ
    public static readonly Color SlateColor = Color.FromArgb(27, 54, 68, 255);//グレー
    public static readonly Color Black = Color.FromArgb(0, 0, 0, 255);//ブラック
}

/// <summary>
/// A second static class, also outside any namespace and kept apart from the palette. Like the
/// palette, it holds only static readonly Eto colors and no logic, here a single field.
/// </summary>
public static class RhinoColors
{

    /// <summary>
    /// Its three channel arguments and its alpha equal those of SanzoWadaColors.HermosaPink, yet
    /// the two are independent fields. Editing one initializer leaves the other as it is, so a
    /// change meant for both must be made in both places.
    /// </summary>
    public static readonly Color SelectionYellow = Color.FromArgb(255, 179, 240, 255);

}
