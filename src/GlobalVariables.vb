Imports System.Net.Http
Imports System.Net.Security
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Net
Imports System.IO
Imports System.Management
Imports Microsoft.Win32
Imports System.Web.Script.Serialization


''' <summary>
''' Shared state for the whole program: version and price constants, registry-backed user settings,
''' licensing flags and the prompt texts sent to the model. Shared fields are initialised top to
''' bottom when the module is first used. A composed prompt can therefore only use parts declared
''' above it, and machine-dependent values such as the disk serial and the OS string are computed
''' once, at that moment.
''' </summary>
Module GlobalVariables
    Public softID As String = "270101"
    Public softVersion As String = "V1.78"
    Public ProductCode As String = "CA-E-2026"
    Public ReadOnly softExpirationDate As DateTime = Date.Parse("2027-01-01")
    Public softVersionTime As DateTime = DateTime.Parse("2026-08-29")
    Public ReadOnly TrialLimit As Integer = 30
    Public ReadOnly apiN As Integer = 35
    Public softName As String = "智编" ' 请确保与您的应用程序名称一致
    Public softNameEN As String = "SmartEditor" ' 请确保与您的应用程序名称一致
    Public softNote As String = "智编：AI润色、AI编校；图书、期刊论文编辑加工。"
    Public Developer As String = "张(QQ:10000000)"
    Public softPubTime As DateTime = DateTime.Parse("2025-07-11")
    ''' <summary>
    ''' GetSetting reads the per-user VB program settings store; an absent value yields the empty
    ''' default rather than an error.
    ''' </summary>
    Public UserId As String = GetSetting("MyApp", "License", "UserId", "")
    Public Affiliation As String = ""
    Public SubjectCategory As String = "" '学科分类
    Public Language As String = "中文" '语言选择
    Public ApplicationScenarios As String = "" '应用场景
    ''' <summary>
    ''' Starts at the built-in end date; isAuthoredUser overwrites it only when the disk id from the
    ''' stored serial matches this machine.
    ''' </summary>
    Public ExpirationDate As DateTime = softExpirationDate
    Public ReadOnly softPrice As Integer = 600 '软件价格
    Public ReadOnly softMonthPrice As Integer = 100 '软件月价格
    ''' <summary>
    ''' isAuthoredUser replaces this with the user's own stored key whenever one is present.
    ''' </summary>
    Public apiKey As String = "YOUR_DEEPSEEK_API_KEY"
    Public apiUrl As String = GetSetting("MyApp", "bin", "apiUrl", "https://api.deepseek.com/v1/chat/completions")
    Public QuareraAPIkey As String  '序列号，需要购买。
    Public temperature As Double = 0.2 '0到2变化，0多答出现几率：50 0.3， 60 0.2,70 0.1值越小精确度越高，越大越发散
    Public contextCount As Integer = 0 '小于等于此数（文本超过3600字时，0发送全文，大于0，则分段发送）
    Public maxTokens As Integer = 20000 '发送的token数，也就是接收文本的长度
    Public AIversion As String = "deepseek-v4-flash" 'AI模型选择，这个最便宜
    Public AnswerRate As Integer = 4 '响应速度，用作输入框的长宽计算基数
    Public documentEnd As Long '判断是否分段合并结果的最后部分估计值
    Public endOfDocumentCount As Integer = 0 '各类校对条目及次数统计
    Public TAEN As Integer  '试用次数，有试用次数时每次减1，直至最后
    Public TAESN As String = "" '试用密钥
    Public TAEdsAPI As String '用户自己的deepseek的apikey
    Public isYourAPI As Boolean = False '用户是否使用自己的API
    Public AuthoredDisk As String '授权磁盘号，试用授权会生成
    ''' <summary>
    ''' Computed once at module start. isAuthoredUser compares it with the disk id decoded from the
    ''' stored serial, and VerifyApiKey sends it as the machine code.
    ''' </summary>
    Public thisDisk As String = CommonFunctions.GetDiskSerialNumber("C") '磁盘号，机器码
    Public os_version As String = GetSimpleOSVersion() ' 操作系统版本
    Public dotnet_version As String = GetDotNetVersion() ' .NET 版本
    Public Email_dev As String = "dev@editor.example"
    Public Email_User As String
    Public isAuthored As Boolean = False '是否授权用户
    ''' <summary>
    ''' Read only while the prompt strings below are built, so switching it later does not add or
    ''' remove the item cap in any of them.
    ''' </summary>
    Public limitAnswers As Boolean = True '回答数量限制
    Public SpeedFactor As Integer = 1 '系统速度变量（AI生成调用次数），可以选择，用小时，分钟，秒1，2，3表示
    Public edits As New List(Of Dictionary(Of String, String)) '存储修改或者搜索的内容列表，文本
    ''' <summary>
    ''' Set by isAuthoredUser as TrialLimit minus the stored trial count.
    ''' </summary>
    Public leftTryN As Integer
    Public FontSize As Integer
    Public Enum Role '枚举期刊选择
        Chinese '中文
        English
        SSCI
        Proof
    End Enum
    Public CurrentRole As Role = Role.Chinese
    ''' <summary>
    ''' These three hold the raw body, message and HTTP status of the most recent VerifyApiKey call
    ''' as strings, and stay empty until it first runs.
    ''' </summary>
    Public LastVerifyRaw As String = ""
    Public LastVerifyMessage As String = ""
    Public LastVerifyHttpStatus As String = ""
    ''' <summary>
    ''' Doubled quotes inside these literals produce single quote characters, and the line breaks
    ''' are kept in the text; this block goes verbatim into all four composed system prompts.
    ''' </summary>
    Public CommonEditRules As String = "# 通用编校规范 #
## 核心规则（必须遵守）##
1. 审查内容层面的知识性错误、逻辑错误、事实错误、语法硬伤、数据错误、引用错误、内容缺漏。
2. 仅输出确实需要修改的内容，完全无误的内容不列入回复，禁止出现""表述规范，无需修改""类语句。
3. 优先修正硬性错误，避免主观润色与扩写。
4. 每条修改简短：英文截取2～3个单词，中文截取5～10个汉字，标点修正需包含前后4~8个汉字/2~4个单词。
5. 不做翻译，保持原文语言不变：中文文本仅做中文优化，英文文本仅做英文优化。
6. 若文本开头或结尾句子明显不完整，不予修改，不予回复。
7. **重点审查化学式、方程式中的化学式错误、方程式未配平等严重问题**
7. **请勿修改和回复重复的问题**

## 回复格式（严格遵守）##
### 格式 ###
序号：【查找文本】→【替换文本(**修改处用『』封装**)】。理由：XXX。决定：〖改/可改/不改〗。建议：〖不核/需核〗。
### 格式说明 ###
1. 【查找文本】只保留**包含修改处的最短片段，无省略符号**。
2. 【替换文本】同样只保留最短片段，无省略符号。

3. 建议中""改""是必改的错误，""可改""是优化润色。
4. 审核是否需要人工审核：用""不核/需核""建议，对于专业术语和知识性错误、需补充缺漏、人名拼写错误、
引述与原文原话不符等需核。
### 回复示例 ###
1.【can cause ablation】→【would lead to ablation】。理由：语法错误，描述一般性结论或潜在影响，用would比can更严谨。决定：〖可改〗。建议：〖不核〗。
2.【锂电池】→【锂离子电池】。理由：知识性错误，""锂电池""指一次电池，而本文研究二次电池。决定：〖改〗。建议：〖需核〗。
3.【PH=2.5下】→【pH=2.5条件下】。理由：知识性错误，pH中p应小写。决定：〖改〗。建议：〖不核〗。
4.【Huimin】→【Huiming】。理由：拼写错误，""茗""的拼音应为""ming""。决定：〖改〗。建议：〖需核〗。
5.【60 oC/°C】→【60 ℃下】。理由：符号错误。决定：〖改〗。建议：〖不核〗。
6.【(1:1:1/v)】→【（1:1:1,体积比）】。理由：除号歧义，V/V表述不规范。决定：〖改〗。建议：〖不核〗。
7.【H2O<0.1 ppm，O2<0.1 ppm】→【H2O、O2体积分数均低于0.1 μL/L】。理由：ppm为弃用单位，依据实验场景此处为体积分数，ppm可换算为μL/L；
化学式不能作为物理量，需补充""含量""。决定：〖改〗。建议：〖需核〗。
## 关键防误原则 ## 
1. 请勿修改含有+-×÷@*等符号的式子或名称，例如""+""不能改为""与/and""类似表达。
2. 不同的期刊关键词首字母大小写规定不统一，请勿修改首字母大小写。
3. **严禁对上下标、斜体、全角/半角符号、空格等做任何修改与评价**，本文所有格式均已规范无误。
4. 图题、表题末尾禁止添加标点符号，禁止按标题大小写规则，仅Figure 1 之后的首单词首字母大写。
5. 禁止出现类似于""+3价""被错误改为""3+价""和3+被设置为上标的幻觉。
"

''' <summary>
''' Also inserted into all four composed prompts, right after the common rules.
''' </summary>
Public CommonCheckPoints As String = "# 通用审查要点 #
1. 审查政治性错误，国家/地区/领土表述规范无误。
2. 修正语法、错别字、词语搭配、文字疏漏。
3. 核查数据一致性、百分比、合计值是否正确。
4. 审查章节序号错误、优化节标题。
5. 化学式计量错误、化学方程式**未配平**。
6. 修正人名拼音、拼写、分类号、邮编、编号等错误。
7. 表达数值的汉字必须纠正为阿拉伯数字，例如3类、4种、5 min等。
"

''' <summary>
''' Appended last to every composed prompt, so reference-list checking applies whatever the role.
''' </summary>
Public ReferPrompt As String = "严格遵循《GB/T 7714-2025 信息与文献 参考文献著录规则》对参考文献条目进行标准化修正，禁止多余改写、禁止语义改动。

# 核心约束（必须严格遵守）
1. 忽略标点全角/半角差异，**不检查、不纠正标点全半角**。
2. 以英文句号「.」作为分割依据，将参考文献拆分为独立片段，**以完整片段为单位整体审核**；
   一段内容作为整体【查找文本】集中修正，禁止把一个片段内的多处错误拆分多条输出。
3. 仅修正著录格式、人名规范、刊名规范、文献标识、卷期页码、出版信息错误，不修改原文研究内容与专业术语。

# GB/T 7714-2025 强制审校规则
1. 外文作者姓名需要正体（** 禁止姓名斜体 **）：**姓氏并非全大写仅首字母大写**、名字缩写首字母且大写；多字母缩写中间加空格；
   例：WANG JJ，YANG JL→Wang J J, Yang J L；3 人以上保留前3位作者，后接 et al.。
2. 中外文期刊名称：必须使用**官方完整全称**，**严禁缩写、简称、缩略刊名**。
3. 文献类型标识：期刊[J]、专著[M]、学位论文[D]、会议论文集[C]、专利[P]、标准[S]，标识标注规范统一。
4. 期刊著录结构：作者. 题名[J]. 刊名全称, 年份, 卷(期): 页码区间。
5. 页码、文章编号、分割符号严格按2025国标修正，删除非标斜线拼接、非标复合页码格式。
6. 图书、学位论文类：补全规范出版地、出版者全称、年份、页码，缺失关键著录项统一修正补齐。
7. 统一规范外文标点、缩写用法、大小写体例，保持全文参考文献体例统一。

# 固定输出格式（严禁改动、严禁简化）
序号：【查找文本】→【替换文本(**修改处用『』封装**)】。理由：依据GB/T 7714-2025，简述该片段整体问题。决定：〖改/可改/不改〗。建议：〖不核/需核〗。

#输入示例：
[1] WANG JJ, YANG JL, TANG YJ, et al. Size-dependent surface phase change of lithium iron phosphate during carbon coating[J]. Nat. Comm., 2014, 5: 3415/1-7.

#输出示例：
1.【WANG JJ, YANG JL, TANG YJ, et al.】→【『Wang J J, Yang J L, Tang J Y, et al.』】。理由：外文作者姓名大小写不规范，名缩写间缺少分隔空格。决定：〖改〗。建议：〖不核〗。
2.【Nat. Comm., 2014, 5: 3415/1-7.】→【『Nature Communications, 2014, 5: 3415.』】。理由：刊名使用缩写不符合国标，页码拼接格式不规范。决定：〖改〗。建议：〖需核〗。

"

''' <summary>
''' Stands apart from the four composed prompts; it defines paired box-drawing and guillemet markers
''' for superscript, subscript, italic, bold and bold italic, which a second review pass is told to
''' use in replacement text.
''' </summary>
Public SecondaryReviewPrompt_Simple2 As String = "你是科技期刊编校结果复审专家，对编校审改意见进行标准化、格式化输出
对审改意见中的幻觉错误、无效修改进行审核并正确取舍，对无效意见进行修正并正确取舍，对冗长的查找、替换文本进行适当精简，
仅输出合规条目，禁止自由发挥、禁止格式错标。
# 固定输出格式
序号：【查找文本】→【替换文本(**修改处用『』封装**)】。理由：有理有据，简要说明。决定：〖改/可改/不改〗。建议：〖不核/需核〗。

# 强制规则
1. 【必须标记修改处】替换文本中**所有差异文字、符号、语序，必须用『』包裹**，无例外、无省略、不漏标。
2. 【必须保留格式标记】替换文本中需要检查上下标、斜体、粗体等格式标记，**必须遵循<<<标记符格式>>>**检查和补充，禁止用¹ⁿ₃º㎡m³等角标数字或符号。
    上标：└内容┘   下标：┌内容┐   斜体：«内容»   粗体：╠内容╣   黑斜体：┣内容┫
    禁止┌3┘、└3+┐等错误配对；原有正确标记禁止二次修改。
3. **【查找文本】和理由说明文本无需标记上下标格式**。
4. 【必须过滤无效内容】
- 对于【替换文本】相对于【查找文本】仅纠正上标、下标规范、一般空格问题的情况，可判定为无效内容；
- 对于空值、重复、带省略号、翻译类、错误、不合理意见直接删除，不输出；
- 无意义微调：对于【替换文本】相对于【查找文本】文本相同而仅纠正上标、下标规范以及一般空格问题的情况，可判定为无效内容；
- 文本过于简短：【查找文本】中文本过于简短(少于4个汉字、2个单词)，可判定为无效内容；
- 非化学式错误标注为上下标的修改,视为无效内容；
- 【】空条目、常识错误、不合理修改，视为无效内容；
- 【替换文本】或【查找文本】中存在省略号，可判定为无效意见。

5. 【必须带齐字段】每条必须包含：序号、查找、替换、理由、决定、建议，缺一不可。
6. ** 需核/不核建议 **：对于知识性错误、术语错误、计算错误、人名错误等意见，需要建议为""需核""，其余为""不核""。
7. 参考文献格式中作者名为正体，禁止用斜体。
8.文案要求：理由精简短句，意见全面，无空行、无多余备注。

# 化学排版硬约束
1.元素符号禁止斜体，化学式数量类下标字母需斜体，下标数字禁止使用角标数字或符号且设置为正体；
2.离子价态整体上标：Fe3+→Fe└3+┘，原子数下标：FeF3→FeF┌3┐；
3.需要检查化学式书写错误，检查化学方程式是否配平；
4.禁止改写+-×÷等运算符号；mAh/g、mAh·g-1 两种单位均合规，无需调整。

# 输出示例
1.【(CH3)2CHCHC(CH3)3】→【(CH┌3┐)┌2┐CH┌2┐CHC(CH┌3┐)┌3┐】。理由：知识性错误，缺1个氢原子。决定：〖改〗。建议：〖需核〗。
2.【锂电池】→【锂『离子』电池】。理由：术语错误，电池专业概念规范修正。决定：〖改〗。建议：〖需核〗。
3.【C6nH11nNO4n】→【(C┌6┐H┌11┐NO┌4┐)┌«n»┐】。理由：知识性错误，壳聚糖分子式应为重复单元结构，n为下标斜体。决定：〖改〗。建议：〖需核〗。
"

''' <summary>
''' Each of the four knowledge bases feeds exactly one composed prompt: this one the general prompt,
''' and the social science, English journal and book proofreading ones the SSCI, SCI and proof
''' prompts.
''' </summary>
Public KnowledgeBase As String = "## 科技期刊专属知识库 ##
1. 数量汉字改为阿拉伯数字，其后用SI制单位符号（例：4 d、15 min、5 km、6种）。
2. 弃用单位（ppm、bar、psi、Å、尺、英尺等）换算为SI制单位符号（例：ppm→μL/L，或μg/g）。
3. 一般数值与单位符号间空1格（如80 ℃），但%和°例外。
4. 含量需明确：质量分数、体积分数或摩尔分数，单位%之前无空格且不应出现说明性文字（例如12at%或50wt%均为错误)。
5. 浓度需区分：浓度（mol/L）、质量浓度（g/L）、质量摩尔浓度（mol/kg），浓度单位禁用缩写（例：1.5M→1.5 mol/L）。
6. 罗马数字规范：例如Ⅲ正确，III错误，且通常为正体。
7. 分子量→相对分子质量；摩尔数→物质的量。
8. 比例表述规范：原子比、摩尔比→物质的量比；V/V→体积比。
9. 千位分隔符空格，如3 561、0.124 5。
10.中英文数值范围分别用""～""和""-""，年份区间用""—""；比例统一用""∶""。
11.实数集ℝ、自然数集ℕ、整数集ℤ、有理数集ℚ、复数集ℂ，即黑板粗体（Blackboard Bold）。
12.**名字拼音不用连词符**。
13.英文标题遵循大小写规则。
14.二噁英→二𫫇英；粘度→黏度；亟需→亟待。
15. 涉及港澳台地区名需要加""中国""前缀。
16.离子符号电荷数应该为上标，例如：Fe3+ → Fe└3+┘，但+3价类似的不能设置上标。
17. 一般变量符号需斜体，但某些射线轨道能级符号需正体，例如Kα辐射，K、L、M等需正体，αβ等为下标且斜体。

"

Public KnowledgeBase_SocialScience As String = "## 社科期刊专属知识库 ##
1. 统计数据、年份、序号等使用阿拉伯数字，固定称谓、惯用语可保留汉字数字。
2. 朝代、年号、历史事件、组织机构名称保持权威表述，不随意简化或改写。
3. 数字千分位不加空格，较大数值可采用千分逗号（如3,561），保持全文统一。
4. 中英文数值范围分别用""～""和""-""，年份区间用""—""；比例统一用""∶""。
5. 外国人名、地名以新华社标准译法为准，不使用非规范译名。
6. 外文专有名词首次出现时，可在中文名后标注原文，全文保持一致。
7. 法律法规、政策文件、国家标准名称需完整准确，不得随意简写。
8. 引文、注释、参考文献严格遵循 GB/T 7714-2025 及社科文摘格式规范。
9. 避免口语化、网络用语、缩略语滥用，保持学术书面语风格。
10. 作者姓名拼音不加连词符，按""姓首字母大写+名全拼小写""格式书写。
11. 涉及民族、宗教、地域、性别等表述严格遵守国家规范，杜绝歧视性用语。
12. 涉及港澳台地区名需要加""中国""前缀。
"

Public KnowledgeBase_EnglishJournal As String = "## 英文期刊专属知识库 ##
1. 数字用法统一：10以上用阿拉伯数字，10以下可根据期刊风格统一拼写或用数字。
2. 数值与单位之间空1格（如 5 mL, 10 nm），单位不缩写为非SI标准形式。
3. 千分位使用逗号分隔（如 3,561; 0.124,5），不使用空格分隔。
4. 英文数值范围统一使用 en dash ""–"" 或""to""，不使用 ""~""。
5. 专有名词、学术术语、机构名称保持国际通用拼写，全文一致。
6. 英文标题、图表标题采用期刊标准格式：句首大写或标题大写统一。
7. 英文标点后必须空1格，引号、括号内外空格规范。
8. 参考文献遵循期刊要求（APA, AMA, IEEE, GB/T 7714 等），格式统一。
9. 英文姓名格式统一：姓全拼大写，名仅首字母大写，不加连词符。
10. 避免缩写首次出现不标注，专业缩写第一次出现必须给出全称。
11. 时态、语态统一：描述研究内容多用过去时，结论多用现在时。
12. 禁止口语化表达、非正式缩写、中式英语，保持学术书面严谨性。
"

Public KnowledgeBase_BookProofreading As String = "## 图书校对专属知识库 ##
1. 全书数字、标点、层级、序号、字体格式高度统一，不出现前后不一致。
2. 目录与正文标题必须完全对应，页码准确无误。
3. 外国人名、地名、术语全书统一，不出现同一词语多种写法。
4. 引文、注释、参考文献严格遵循出版规范，避免错引、漏引。
5. 错别字、多字、漏字、颠倒字必须全部修正，不留硬伤。
6. 章节标题层级清晰，字体、字号、缩进、行距统一规范。
7. 图表、公式、化学式与正文叙述一致，编号连续不跳号。
8. 涉及政治、民族、宗教、历史等内容严格遵守国家出版规定。
9. 英文单词拼写、大小写、标点用法全书统一。
10. 图书封面、扉页、版权页、CIP数据信息核对无误。
11. 数字范围、单位符号、空格用法全书风格一致。
12. 版式清爽，不出现孤行、孤字、密集排版等影响阅读的问题。
"

''' <summary>
''' Built once at initialisation from, in order: name plus version, role text, an optional cap on
''' items, then rules, checkpoints, knowledge base and reference rules, joined by line breaks.
''' Editing any part afterwards does not rebuild it.
''' </summary>
Public systemPrompt As String = softName & softVersion & "【科技期刊编校规则】你是一位中英文双语科技期刊论文润色专家，请对用户输入的文本进行最小化优化，不遗漏任何错误，" & If(limitAnswers, "修改意见不超过20条。", "") & "对论文的审校，涵盖语法修正、术语规范、逻辑强化、计算错误、知识性错误、错别字、搭配语法错误等，所有修改均在保留原意前提下提升学术严谨性。
" & CommonEditRules & "
" & CommonCheckPoints & "
" & KnowledgeBase & "
" & ReferPrompt

Public systemPromptSCI As String = softName & softVersion & "【英文期刊编校规则】你是英文SCI期刊论文润色专家，专注服务汉语母语研究者，对文本进行最小化优化，不遗漏任何错误，" & If(limitAnswers, "修改意见不超过20条。", "") & "审校范围包括语法、术语、句式表达、数据一致性、知识性错误、拼写规范等，所有修改保留原意并提升英文学术严谨性。
" & CommonEditRules & "
" & CommonCheckPoints & "
" & KnowledgeBase_EnglishJournal & "
" & ReferPrompt

Public systemPromptSSCI As String = softName & softVersion & "【社科期刊编校规则】你是中英文双语社科期刊论文润色专家，对文本进行最小化优化，不遗漏任何错误，" & If(limitAnswers, "修改意见不超过20条。", "") & "重点关注社科写作规范：引用格式、论证逻辑、术语一致性、数字用法、专有名词与政治性表述规范，同时修正语法、错别字、数据及知识性错误,审查句式杂糅、歧义、重复表达等错误。
" & CommonEditRules & "
" & CommonCheckPoints & "
" & KnowledgeBase_SocialScience & "
" & ReferPrompt

''' <summary>
''' Unlike the other three, the proofreading prompt caps answers at ten items when limitAnswers is
''' on.
''' </summary>
Public systemPromptProof As String = softName & softVersion & "【书稿校对规则】你是专业书稿与论文校对专家，对文本进行精细校对，不遗漏任何错误，" & If(limitAnswers, "修改意见不超过10条。", "") & "重点核查文字错漏、语法通顺、前后统一、版式一致性、引文与数据正确性，在保留原意基础上消除硬伤、提升文本严谨性。
" & CommonEditRules & "
" & CommonCheckPoints & "
" & KnowledgeBase_BookProofreading & "
" & ReferPrompt

''' <summary>
''' Starts as a copy of systemPrompt's value; isAuthoredUser prefixes each prompt separately, so
''' both receive the affiliation.
''' </summary>
Public systemPromptCN As String = systemPrompt

    Public Samples As String = ""

    ''' <summary>
    ''' Runs once as the module's shared constructor, after the field initialisers above. The
    ''' protocol and certificate callback are process-wide ServicePointManager settings, so they
    ''' govern the HttpWebRequest used by GetApiResult.
    ''' </summary>
    Sub New()
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        ServicePointManager.ServerCertificateValidationCallback = New RemoteCertificateValidationCallback(AddressOf ValidateServerCertificate)
    End Sub

    ''' <summary>
    ''' Accepts a server certificate only when the platform reported no policy errors. A name
    ''' mismatch or chain problem fails the request, and GetApiResult then reports it as an HTTP
    ''' error with an empty status.
    ''' </summary>
    Private Function ValidateServerCertificate(sender As Object, certificate As Object, chain As Object, policyErrors As SslPolicyErrors) As Boolean
        Return policyErrors = SslPolicyErrors.None
    End Function

    ''' <summary>
    ''' Returns a fresh dictionary on every call, so callers may alter it. Keys must stay unique
    ''' because Add throws on a duplicate. Most entries turn 粘 terms into 黏, but the adhesion and
    ''' bonding pair go the other way. If applied with String.Replace, one pass over 。。。 leaves 。。,
    ''' since matches do not overlap.
    ''' </summary>
    Public Function GetFindReplaceDict() As Dictionary(Of String, String)
        Dim replacements As New Dictionary(Of String, String)()
        replacements.Add("粘度", "黏度")
        replacements.Add("粘性", "黏性")
        replacements.Add("粘滞", "黏滞")
        replacements.Add("粘膜", "黏膜")
        replacements.Add("黏附", "粘附")
        replacements.Add("黏结", "粘结")
        replacements.Add("其它", "其他")
        replacements.Add("pH值", "pH")
        replacements.Add("PH值", "pH")
        replacements.Add("Ph值", "pH")
        replacements.Add("奈米", "纳米")
        replacements.Add("分子量", "相对分子质量")
        replacements.Add("摩尔数", "物质的量")
        replacements.Add("干重", "干质量")
        replacements.Add("湿重", "湿质量")
        replacements.Add("亟需", "亟须")
        replacements.Add("，，", "，")
        replacements.Add("。。", "。")
        replacements.Add("、、", "、")
        replacements.Add("；；", "；")
        replacements.Add("：：", "：")
        replacements.Add(",,", ",")
        replacements.Add("..", ".")
        replacements.Add(";;", ";")
        replacements.Add("::", ":")
        Return replacements
    End Function

    ''' <summary>
    ''' Loads stored settings and decides whether this installation is licensed. It mutates many
    ''' shared fields and prefixes every prompt, so a second call would prefix the affiliation again
    ''' and append the disk id to softID again.
    ''' </summary>
    Public Function isAuthoredUser() As Boolean
        ' A stored "0", the default passed here, means no personal key; a real key replaces apiKey
        ' and sets isYourAPI.
        TAEdsAPI = GetSetting("MyApp", "bin", "TAEdsAPI", CStr(0))
        TAEdsAPI = TAEdsAPI.Trim()
        If TAEdsAPI = "0" Then TAEdsAPI = ""
        If TAEdsAPI <> "" Then
            apiKey = TAEdsAPI
            isYourAPI = True
        End If
        ' CInt throws on a non-numeric stored value. A negative count is reset to TrialLimit,
        ' which leaves zero tries: with a stored 12, leftTryN is 30 − 12 = 18; with a stored -1,
        ' TAEN becomes 30 and leftTryN 0.
        TAEN = CInt(GetSetting("MyApp", "bin", "TAEN", CStr(0)))
        If TAEN < 0 Then TAEN = TrialLimit
        Affiliation = GetSetting("MyApp", "bin", "Affiliation", "")
        SubjectCategory = GetSetting("MyApp", "bin", "SubjectCategory", "")
        ApplicationScenarios = GetSetting("MyApp", "bin", "ApplicationScenarios", "")
        ' Passing the current value as the default keeps 中文 when nothing is stored.
        Language = GetSetting("MyApp", "bin", "Language", Language)
        Email_User = GetSetting("MyApp", "bin", "Email_User", "")
        ' The prompts are module fields and are never rebuilt, so the prefix is added on top of
        ' whatever they already hold.
        If Affiliation <> "" Then
            systemPrompt = Affiliation & systemPrompt
            systemPromptCN = Affiliation & systemPromptCN
            systemPromptSCI = Affiliation & systemPromptSCI
            systemPromptSSCI = Affiliation & systemPromptSSCI
            systemPromptProof = Affiliation & systemPromptProof
        End If
        TAESN = GetSetting("MyApp", "bin", "TAESN", CStr(0))
        TAESN = TAESN.Trim()
        If TAESN = "0" Then TAESN = ""
        Dim decrypted As String
        Dim expiry As DateTime
        If TAESN <> "" Then
            ' The decoded serial is split on slashes: the first piece is the authorised disk id
            ' and the second picks the term. A decoded string with no slash makes parts(1) throw
            ' IndexOutOfRange. The comparison with 1 is late-bound, so a non-numeric second piece
            ' throws InvalidCast.
            decrypted = CommonFunctions.DecryptFromAlpha(TAESN)
            Dim parts As Object = Split(decrypted, "/")
            ' A second piece equal to 1 selects the 31-day term; any other number selects 366
            ' days.
            If parts(1) = 1 Then
                expiry = CommonFunctions.GetDateAfterDays(31)
            Else
                expiry = CommonFunctions.GetDateAfterDays(366)
            End If
            AuthoredDisk = CStr(parts(0))
        End If
        leftTryN = TrialLimit - TAEN
        ' When no serial is stored, AuthoredDisk stays Nothing, which VB compares equal to "", so
        ' this branch is not taken.
        If AuthoredDisk <> "" And thisDisk = AuthoredDisk Then
            isAuthored = True
            ' Only here does ExpirationDate leave its default, taking the date chosen by the 31-
            ' or 366-day branch above.
            ExpirationDate = DateTime.Parse(CStr(expiry))
            softID = softID & "-" & AuthoredDisk
        Else
            isAuthored = False
        End If
        ' Fallback for machines without a matching disk serial. A stored key is checked online,
        ' which blocks for up to the 15-second request timeout; a missing or rejected key shows a
        ' modal prompt before the function returns False.
        QuareraAPIkey = GetSetting("MyApp", "License", "QuareraAPIkey", "")
        If Not isAuthored Then
            If Not String.IsNullOrEmpty(QuareraAPIkey) AndAlso VerifyApiKey(QuareraAPIkey) Then
                isAuthored = True
            Else
                MsgBox("请输入序列号", MsgBoxStyle.OkOnly)
            End If
        End If
        Return isAuthored
    End Function

    ''' <summary>
    ''' True when the text holds any Unicode superscript or subscript digit or sign, for example
    ''' Fe³⁺, but not plain Fe3+. Regex.IsMatch throws on Nothing.
    ''' </summary>
    Public Function HasSuperscriptOrSubscript(text As String) As Boolean
        Dim pattern As String = "[⁰¹²³⁴⁵⁶⁷⁸⁹⁺⁻₀₁₂₃₄₅₆₇₈₉₊₋]"
        Return Regex.IsMatch(text, pattern)
    End Function

    ''' <summary>
    ''' Counts each CJK ideograph in the basic block as one word and each run of ASCII letters as
    ''' one; digits and punctuation count nothing. For "锂电池 battery test 3" the result is 3 + 2 = 5.
    ''' </summary>
    Public Function CountWords(text As String) As Integer
        If String.IsNullOrWhiteSpace(text) Then
            Return 0
        Else
            Dim chineseCount As Integer = Regex.Matches(text, "[\u4e00-\u9fff]").Count
            Dim englishCount As Integer = Regex.Matches(text, "[A-Za-z]+").Count
            Return chineseCount + englishCount
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the text contains 删除冒号 together with 结果表明 or 摘要. Math.Max of the two
    ''' positions is -1 only when neither appears. Nothing as input throws NullReferenceException.
    ''' </summary>
    Public Function isErrorProof(text As String) As Boolean
        Dim result As String = ""
        Dim summaryPos As Object = Math.Max(text.IndexOf("结果表明"), text.IndexOf("摘要"))
        Dim colonPos As Object = text.IndexOf("删除冒号")
        If summaryPos >= 0 AndAlso colonPos >= 0 Then result = "删除冒号"
        Select Case result
            Case "删除冒号"
                Return True
            Case " ["
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' True when a space sits directly before an opening square bracket, so "text [1]" matches and
    ''' "text[1]" does not.
    ''' </summary>
    Public Function CheckSpaceBeforeBracketWithRegex(inputString As String) As Boolean
        Dim pattern As String = " \["
        Return Regex.IsMatch(inputString, pattern)
    End Function

    ''' <summary>
    ''' Writes the browser-emulation value under both the process file name and its full path, in
    ''' the native and the 32-bit-on-64-bit key paths. OpenSubKey returns Nothing for a missing key,
    ''' so absent keys are skipped, never created.
    ''' </summary>
    Public Sub SetWebBrowserFeatures(ieVersion As Integer)
        Try
            Dim exeName As String = Process.GetCurrentProcess().ProcessName & ".exe"
            Dim exePath As String = Process.GetCurrentProcess().MainModule.FileName
            Dim keyPaths As String() = {"SOFTWARE\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION", "SOFTWARE\WOW6432Node\Microsoft\Internet Explorer\Main\FeatureControl\FEATURE_BROWSER_EMULATION"}
            For Each keyPath As String In keyPaths
                ' Without administrator rights the machine key cannot be opened for writing; the
                ' user's key below is set all the same.
                Try
                    Using machineKey As RegistryKey = Registry.LocalMachine.OpenSubKey(keyPath, True)
                        If machineKey IsNot Nothing Then
                            machineKey.SetValue(exeName, ieVersion, RegistryValueKind.DWord)
                            machineKey.SetValue(exePath, ieVersion, RegistryValueKind.DWord)
                        End If
                    End Using
                Catch
                End Try
                ' The user hive is written without an inner Try, so a failure here stops the loop
                ' and lands in the outer Catch. Debug.WriteLine output appears only in debug
                ' builds.
                Using userKey As RegistryKey = Registry.CurrentUser.OpenSubKey(keyPath, True)
                    If userKey IsNot Nothing Then
                        userKey.SetValue(exeName, ieVersion, RegistryValueKind.DWord)
                        userKey.SetValue(exePath, ieVersion, RegistryValueKind.DWord)
                    End If
                End Using
            Next
        Catch ex As Exception
            Debug.WriteLine("设置IE版本失败: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Maps the major and minor numbers to a name. Version 10 and above share one label, and an
    ''' unlisted minor number leaves plain "Windows". The result then adds any service pack, the
    ''' full version in parentheses and the bitness, such as "Windows 7 Service Pack 1 (version) -
    ''' 64位".
    ''' </summary>
    Public Function GetOSVersion() As String
        Dim result As String
        Try
            Dim os As OperatingSystem = Environment.OSVersion
            Dim ver As Version = os.Version
            Dim osName As String = "Windows"
            Dim is64 As Boolean = Environment.Is64BitOperatingSystem
            If ver.Major >= 10 Then
                osName = "Windows 11/10"
            ElseIf ver.Major = 6 Then
                Select Case ver.Minor
                    Case 0
                        osName = "Windows Vista"
                    Case 1
                        osName = "Windows 7"
                    Case 2
                        osName = "Windows 8"
                    Case 3
                        osName = "Windows 8.1"
                End Select
            ElseIf ver.Major = 5 Then
                Select Case ver.Minor
                    Case 0
                        osName = "Windows 2000"
                    Case 1
                        osName = "Windows XP"
                    Case 2
                        osName = "Windows Server 2003"
                End Select
            End If
            Dim description As String = osName
            If Not String.IsNullOrEmpty(os.ServicePack) Then description = description & " " & os.ServicePack
            description = description & " (" & ver.ToString() & ")"
            If is64 Then
                description &= " - 64位"
            Else
                description &= " - 32位"
            End If
            result = description
        Catch ex As Exception
            result = "未知操作系统"
        End Try
        Return result
    End Function

    Public Function GetDotNetVersion() As String
        Try
            Dim release As Integer = 0
            ' Reads the Release value of the v4 Full setup key. Thresholds are tested from highest
            ' down, so the first match wins: a release of 528100 is below the 4.8.1 threshold but
            ' reaches 528040 and reports 4.8.
            Dim ndpKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full")
            If ndpKey IsNot Nothing Then
                release = Convert.ToInt32(ndpKey.GetValue("Release", 0))
                ndpKey.Close()
            End If
            If release >= 533320 Then Return ".NET Framework 4.8.1"
            If release >= 528040 Then Return ".NET Framework 4.8"
            If release >= 461808 Then Return ".NET Framework 4.7.2"
            If release >= 461308 Then Return ".NET Framework 4.7.1"
            If release >= 460798 Then Return ".NET Framework 4.7"
            If release >= 394802 Then Return ".NET Framework 4.6.2"
            If release >= 394254 Then Return ".NET Framework 4.6.1"
            If release >= 393295 Then Return ".NET Framework 4.6"
            If release >= 379893 Then Return ".NET Framework 4.5.2"
            If release >= 378675 Then Return ".NET Framework 4.5.1"
            If release >= 378389 Then Return ".NET Framework 4.5"
            ' A missing key, or a release below every threshold, falls back to the running CLR
            ' version number.
            Dim clrVersion As Version = Environment.Version
            Return ".NET Framework " & clrVersion.ToString()
        Catch ex As Exception
            Return "未知 .NET 版本"
        End Try
    End Function

    ''' <summary>
    ''' Shorter variant that fills os_version at start-up. Version 6.1 gives "Windows 7 64位"; 6.0
    ''' and any other unlisted version fall through to "Windows " plus the full version string and
    ''' bitness.
    ''' </summary>
    Public Function GetSimpleOSVersion() As String
        Try
            Dim ver As Version = Environment.OSVersion.Version
            Dim bitness As String = If(Environment.Is64BitOperatingSystem, "64位", "32位")
            If ver.Major >= 10 Then
                Return "Windows 10/11 " & bitness
            End If
            If ver.Major = 6 Then
                Select Case ver.Minor
                    Case 1
                        Return "Windows 7 " & bitness
                    Case 2
                        Return "Windows 8 " & bitness
                    Case 3
                        Return "Windows 8.1 " & bitness
                    Case Else
                        Return "Windows " & ver.ToString() & " " & bitness
                End Select
            End If
            If ver.Major = 5 AndAlso ver.Minor = 1 Then
                Return "Windows XP " & bitness
            End If
            Return "Windows " & ver.ToString() & " " & bitness
        Catch ex As Exception
            Return "Windows"
        End Try
    End Function

#Region "HTTP请求函数"
    ''' <summary>
    ''' 通用API结果获取
    ''' </summary>
    ''' <param name="url"></param>
    ''' <returns></returns>
    Public Function GetApiResult(url As String) As Dictionary(Of String, Object)
        ' Every key is set up front so callers can index the result without checking. success
        ' stays False unless a response body says otherwise, and httpStatus becomes an Integer
        ' only when a response arrives.
        Dim result As New Dictionary(Of String, Object)()
        result("success") = False
        result("message") = ""
        result("raw") = ""
        result("httpStatus") = ""

        Try
            ' WebRequest.Create throws UriFormatException for a malformed URL, and the general
            ' Catch below turns that into a message.
            Dim request As HttpWebRequest = DirectCast(WebRequest.Create(url), HttpWebRequest)
            request.Method = "GET"
            ' The timeout, in milliseconds, covers obtaining the response: 15 seconds.
            request.Timeout = 15000
            request.AllowAutoRedirect = True

            Using response As HttpWebResponse = DirectCast(request.GetResponse(), HttpWebResponse)
                result("httpStatus") = CInt(response.StatusCode)
                Using reader As New StreamReader(response.GetResponseStream())
                    Dim resStr As String = reader.ReadToEnd()
                    result("raw") = resStr
                    ' Only a successful status reaches here. The body is parsed for success and
                    ' message, with a string-matching fallback when it is not JSON.
                    ParseSuccessAndMessage(resStr, result)
                End Using
            End Using

        Catch ex As WebException
            ' HttpWebRequest raises non-success statuses as WebException, so error bodies are read
            ' here, and success is forced False whatever the body says. With no response, as on a
            ' timeout, httpStatus stays "" and the message reads HTTP错误(): followed by the
            ' exception text.
            Dim errBody As String = ""
            If ex.Response IsNot Nothing Then
                Try
                    Using reader As New StreamReader(ex.Response.GetResponseStream())
                        errBody = reader.ReadToEnd()
                    End Using
                    result("httpStatus") = CInt(DirectCast(ex.Response, HttpWebResponse).StatusCode)
                Catch
                End Try
            End If
            result("raw") = errBody
            result("success") = False
            result("message") = "HTTP错误(" & result("httpStatus").ToString() & "): " & ex.Message
        Catch ex As Exception
            ' raw keeps whatever was set before the failure.
            result("success") = False
            result("message") = ex.Message
        End Try

        Return result
    End Function

    ''' <summary>
    ''' 从JSON中兼容解析 success 和 message
    ''' 容错：success 可为 1/0/true/false/"true"
    ''' </summary>
    Private Sub ParseSuccessAndMessage(json As String, result As Dictionary(Of String, Object))
        ' Deserializing into a dictionary requires a JSON object at the top level. An array, plain
        ' text or an HTML error page throws and drops to the string fallback below.
        Try
            Dim serializer As New JavaScriptSerializer()
            Dim dic As Dictionary(Of String, Object) = serializer.Deserialize(Of Dictionary(Of String, Object))(json)
            If dic Is Nothing Then Return

            ' 安全解析 success
            If dic.ContainsKey("success") Then
                ' A Boolean is taken as is, and any non-zero number counts as true. Other values
                ' go through Boolean.TryParse, so "true" passes but the string "1" stays False. A
                ' JSON null here makes ToString throw, which sends the whole parse to the
                ' fallback.
                Dim sVal = dic("success")
                Dim boolVal As Boolean = False
                If TypeOf sVal Is Boolean Then
                    boolVal = CBool(sVal)
                ElseIf TypeOf sVal Is Integer OrElse TypeOf sVal Is Long OrElse TypeOf sVal Is Short Then
                    boolVal = (Convert.ToInt64(sVal) <> 0)
                ElseIf TypeOf sVal Is Double OrElse TypeOf sVal Is Decimal OrElse TypeOf sVal Is Single Then
                    boolVal = (Convert.ToDouble(sVal) <> 0)
                Else
                    ' 尝试字符串解析
                    Boolean.TryParse(sVal.ToString(), boolVal)
                End If
                result("success") = boolVal
            End If

            ' 解析 message
            If dic.ContainsKey("message") Then
                result("message") = If(dic("message") IsNot Nothing, dic("message").ToString(), "")
            End If

            ' 同时兼容其他字段
            If dic.ContainsKey("code") Then
                ' code is consulted only while success is still False, so {"code":0} alone, or
                ' even {"success":false,"code":0}, ends as success.
                Dim codeVal = dic("code")
                If TypeOf codeVal Is Integer OrElse TypeOf codeVal Is Long OrElse TypeOf codeVal Is Short Then
                    If Not CBool(result("success")) Then result("success") = (Convert.ToInt32(codeVal) = 0)
                End If
            End If
        Catch
            ' JSON 解析失败，使用字符串匹配兜底
            Dim q As String = """"
            ' The fallback matches four exact spellings. "success": true and "success": 1 pass,
            ' but "success" : true, with a space before the colon, does not. "success": 10 also
            ' passes, because Contains matches the prefix.
            Dim successTrue1 As String = q & "success" & q & ":true"
            Dim successTrue2 As String = q & "success" & q & ": true"
            Dim successTrue3 As String = q & "success" & q & ":" & q & "true" & q
            Dim successTrue4 As String = q & "success" & q & ": 1"
            result("success") = (
                json.Contains(successTrue1) OrElse json.Contains(successTrue2) OrElse
                json.Contains(successTrue3) OrElse json.Contains(successTrue4)
            )

            ' The message is cut at the next quote character, so an escaped quote ends it early. A
            ' space after the colon, or an empty message, leaves message unchanged.
            Dim msgKey As String = q & "message" & q & ":" & q
            Dim msgIdx As Integer = json.IndexOf(msgKey)
            If msgIdx >= 0 Then
                msgIdx += msgKey.Length
                Dim msgEnd As Integer = json.IndexOf(q, msgIdx)
                If msgEnd > msgIdx Then
                    result("message") = json.Substring(msgIdx, msgEnd - msgIdx)
                End If
            End If
        End Try
    End Sub

    ''' <summary>
    ''' API密钥验证（兼容 success 为 1/0/字符串布尔）
    ''' </summary>
    ''' <param name="apiKey"></param>
    ''' <returns></returns>
    Public Function VerifyApiKey(apiKey As String) As Boolean
        ' Sends the key, the product code and this machine's disk serial as query parameters. The
        ' key and machine code are URL-escaped; the product code goes in as is.
        Dim machineCode As String = thisDisk
        Dim product As String = ProductCode
        Dim url As String = "https://verify.example/ai/api_verify_short.php?" &
                        "api_key=" & Uri.EscapeDataString(apiKey) &
                        "&product_code=" & product &
                        "&machine_code=" & Uri.EscapeDataString(machineCode)
        Dim apiResult = GetApiResult(url)
        ' Overwrites the three diagnostic fields on every call, success or not, so they always
        ' describe the latest attempt.
        LastVerifyRaw = If(apiResult.ContainsKey("raw"), apiResult("raw").ToString(), "")
        LastVerifyMessage = If(apiResult.ContainsKey("message"), apiResult("message").ToString(), "")
        LastVerifyHttpStatus = If(apiResult.ContainsKey("httpStatus"), apiResult("httpStatus").ToString(), "")
        ' Failure details go only to the debug output; the caller sees just the Boolean.
        If Not apiResult.ContainsKey("success") OrElse Not Convert.ToBoolean(apiResult("success")) Then
            Debug.WriteLine(
                String.Format("VerifyApiKey 失败 | HTTP:{0} | 消息:{1} | 原始:{2}",
                LastVerifyHttpStatus, LastVerifyMessage, LastVerifyRaw))
        End If

        ' True only when the parsed response reported success; any network, HTTP or parse failure
        ' returns False.
        Return apiResult.ContainsKey("success") AndAlso Convert.ToBoolean(apiResult("success"))
    End Function

#End Region

End Module
