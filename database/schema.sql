-- Database schema (T-SQL) of the recruiting system: every table and column the code of parts 001-004 reads or writes.

CREATE TABLE agencies (
    agencyname varchar(255)
);

CREATE TABLE appapplication (
    seq int IDENTITY(1,1) PRIMARY KEY,
    answertype varchar(50),
    qatype varchar(50)
);

CREATE TABLE appapplicationdd (
    acceptable varchar(10),
    ddchoice varchar(255),
    qseq int
);

CREATE TABLE appforms (
    seq int IDENTITY(1,1) PRIMARY KEY,
    appapproveddate datetime,
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    confidential varchar(10),
    description varchar(255),
    filetype varchar(10),
    form image,
    formdate datetime,
    formname varchar(255),
    formtype varchar(50),
    ispublic varchar(10)
);

CREATE TABLE apphistory (
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    histdate datetime,
    histsource varchar(50),
    histtype text,
    prettyhistory text,
    reqcode varchar(50),
    statuscode varchar(50)
);

-- applnum is the identity: inserts read it back through @@IDENTITY
CREATE TABLE applicant (
    applnum int IDENTITY(1,1) PRIMARY KEY,
    agreedate datetime,
    agreement varchar(10),
    agreesignature varchar(255),
    applicationdate datetime,
    birthcity varchar(50),
    birthdate datetime,
    cellphone varchar(25),
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    coverletter text,
    desiredsalary varchar(50),
    disvet varchar(10),
    email varchar(100),
    empref varchar(50),
    ethnic varchar(50),
    favoritecolor varchar(50),
    fax varchar(25),
    firstname varchar(30),
    gender varchar(1),
    handicap varchar(10),
    hispanic varchar(1),
    homecity varchar(30),
    homecountry varchar(30),
    homephone varchar(25),
    homestate varchar(2),
    homestreet1 varchar(100),
    homestreet2 varchar(100),
    homezip varchar(10),
    lastname varchar(30),
    linkedinurl varchar(255),
    maidenname varchar(30),
    maritalstatus varchar(10),
    medalvet varchar(10),
    middlename varchar(20),
    misc1 varchar(255),
    misc2 varchar(255),
    misc3 varchar(255),
    misc4 varchar(255),
    misc5 varchar(255),
    misc6 varchar(255),
    misc7 varchar(255),
    misc8 varchar(255),
    misc9 varchar(255),
    misc10 varchar(255),
    misc11 varchar(255),
    misc12 varchar(255),
    misc13 varchar(255),
    misc14 varchar(255),
    misc15 varchar(255),
    misc16 varchar(255),
    misc17 varchar(255),
    misc18 varchar(255),
    misc19 varchar(255),
    misc20 varchar(255),
    nickname varchar(30),
    onboardingdisclosureapproved varchar(10),
    othervet varchar(10),
    petname varchar(50),
    pin varchar(300),
    positiondesired varchar(50),
    primaryemail varchar(10),
    primaryphone varchar(10),
    protectedveteran varchar(10),
    refcat varchar(50),
    referralsource varchar(50),
    resume text,
    resumefile image,
    resumefiletype varchar(10),
    specialdisvet varchar(10),
    sslogin varchar(100),
    ssn varchar(11),
    status varchar(50),
    statusdate datetime,
    vetsep varchar(10),
    vietnamvet varchar(10),
    workemail varchar(100),
    workext varchar(15),
    workphone varchar(25)
);

CREATE TABLE applicantrankings (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    userid varchar(50)
);

CREATE TABLE appnote (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    followup datetime,
    note text,
    notedate datetime,
    notetype varchar(50),
    recruiter varchar(30)
);

-- completedsteps counts finished steps; inserts leave it out and the code reads it with Convert.ToInt32, so it starts at 0
CREATE TABLE apponboarding (
    appjobstatus varchar(50),
    applnum int,
    appoverallstatus varchar(50),
    completedsteps int DEFAULT 0,
    reqcode varchar(50),
    reqstatus varchar(50),
    selectedsteps int,
    wizapptasks varchar(10),
    wizapptaskscompleted varchar(10),
    wizdemo varchar(10),
    wizdemocompleted varchar(10),
    wizhr varchar(10),
    wizhrcompleted varchar(10),
    wizinternalemail varchar(10),
    wizinternalemailcompleted varchar(10),
    wiznewempemail varchar(10),
    wiznewempemailcompleted varchar(10),
    wizreview varchar(10),
    wizreviewcompleted varchar(10)
);

CREATE TABLE apponboardingviewforms (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    approved varchar(10),
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    filename varchar(255),
    form image,
    formseq int
);

CREATE TABLE appreq (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    assigndate datetime,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    reqcode varchar(50),
    status varchar(50),
    statusdate datetime
);

CREATE TABLE appreqquestions (
    seq int IDENTITY(1,1) PRIMARY KEY,
    answer text,
    applnum int,
    appreqseq int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    oseq int,
    qorder int,
    qseq int
);

CREATE TABLE broadbeanusers (
    cruser varchar(50)
);

CREATE TABLE codetables (
    c1 varchar(50),
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    code varchar(50),
    descr varchar(50),
    inactive varchar(10),
    n1 varchar(50),
    syn varchar(max),
    wtable varchar(50)
);

CREATE TABLE correspondenceadmin (
    seq int IDENTITY(1,1) PRIMARY KEY,
    csubject varchar(255),
    ctext text
);

CREATE TABLE deltekcostpoint (
    adjustedhiredate datetime,
    applnum int,
    company varchar(255),
    corpofficer varchar(255),
    defaultotstate varchar(255),
    eligautopay varchar(255),
    employeeclass varchar(255),
    employeeid varchar(255),
    employeetype varchar(255),
    flsaexempt varchar(255),
    generallaborcat varchar(255),
    hiredate datetime,
    hirereq varchar(255),
    homeorg varchar(255),
    homeref1 varchar(255),
    homeref2 varchar(255),
    hourlysalary varchar(255),
    hphoneext varchar(255),
    inunion varchar(255),
    jobtitle varchar(50),
    laborgroup varchar(255),
    laborlocation varchar(255),
    leavecycle varchar(255),
    locator varchar(255),
    managername varchar(255),
    payrate varchar(255),
    paytype varchar(255),
    plc varchar(255),
    prservempid varchar(255),
    reason varchar(255),
    seasonal varchar(255),
    secorgid varchar(255),
    supervisorname varchar(255),
    timesheetcycle varchar(255),
    tsaccount varchar(255),
    tsdefglc varchar(255),
    tsdeflabloc varchar(255),
    tsorg varchar(255),
    tsproject varchar(255),
    tsref1 varchar(255),
    tsref2 varchar(255),
    visatype varchar(255),
    workercomp varchar(255),
    yearlyworkhours varchar(255)
);

CREATE TABLE deltekcostpointdefaults (
    enabled varchar(10)
);

CREATE TABLE ebiusers (
    cruser varchar(50)
);

CREATE TABLE education (
    address1 varchar(80),
    address2 varchar(80),
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    degree varchar(50),
    gpa varchar(10),
    grad varchar(10),
    gradyear varchar(4),
    major varchar(50),
    note text,
    school varchar(50),
    yearsattended varchar(25)
);

CREATE TABLE emaillog (
    emaildate datetime,
    emailmessage text,
    emailsubject varchar(255),
    emailtime varchar(20),
    sentto varchar(max),
    userid varchar(50)
);

CREATE TABLE employeereferral (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int
);

CREATE TABLE equestusers (
    cruser varchar(50),
    eqpwd varchar(50),
    equser varchar(50)
);

CREATE TABLE errorlog (
    errordate datetime,
    errormessage text,
    errortime varchar(20),
    userid varchar(50)
);

CREATE TABLE favorites (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    req varchar(50),
    userid varchar(50)
);

CREATE TABLE gcsdefaults (
    enabled varchar(10)
);

CREATE TABLE greatplainssetup (
    enabled varchar(10)
);

CREATE TABLE invite (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    comments text,
    duration varchar(10),
    invitedate datetime,
    invitetime varchar(20),
    location varchar(255),
    reqcode varchar(50),
    requestedby varchar(50),
    tosee varchar(50)
);

CREATE TABLE invitequestions (
    seq int IDENTITY(1,1) PRIMARY KEY,
    answertype varchar(50)
);

CREATE TABLE invitequestionsdd (
    ddchoice varchar(255),
    qseq int
);

CREATE TABLE links (
    seq int IDENTITY(1,1) PRIMARY KEY,
    link varchar(255),
    linkname varchar(255),
    location varchar(255),
    newwindow varchar(10)
);

CREATE TABLE linksecurity (
    linkseq int,
    userid varchar(50)
);

CREATE TABLE login (
    aapage1 varchar(255),
    aapage2 varchar(255),
    aapage3 varchar(255),
    admin varchar(10),
    advapp varchar(10),
    appfindrange varchar(255),
    appfindsort varchar(255),
    appfindstatus varchar(255),
    appnotesinvite varchar(10),
    appnotesoffer varchar(10),
    appnotesroute varchar(10),
    appsecall varchar(10),
    appsecinvite varchar(10),
    appsecoffer varchar(10),
    appsecreq varchar(10),
    appsecroute varchar(10),
    availappnotes varchar(255),
    availappsadvcrit text,
    availreqnotes varchar(255),
    availreqs varchar(10),
    availreqsadvcrit text,
    availreqsorg1 varchar(max),
    availreqsorg2 varchar(max),
    availreqsorg3 varchar(max),
    availreqsorg4 varchar(max),
    availreqsorg5 varchar(max),
    crdelegate varchar(10),
    disabled varchar(10),
    email varchar(255),
    evaluator varchar(10),
    fav1 varchar(255),
    fav2 varchar(255),
    fav3 varchar(255),
    fav4 varchar(255),
    fav5 varchar(255),
    fav6 varchar(255),
    fav7 varchar(255),
    forcechange varchar(10),
    hiringmanager varchar(10),
    homepage varchar(255),
    homepagedefaults varchar(255),
    initials varchar(50),
    logingroup varchar(50),
    memory varchar(255),
    memreqassapps varchar(10),
    offerapprovalpref varchar(10),
    otherinbox varchar(10),
    pwd varchar(255),
    recruiter varchar(10),
    req1 varchar(255),
    req2 varchar(255),
    req3 varchar(255),
    req4 varchar(255),
    req5 varchar(255),
    req6 varchar(255),
    reqapprovalpref varchar(10),
    reqdef varchar(255),
    reqsecall varchar(10),
    reqsecapprover varchar(10),
    reqseccreated varchar(10),
    reqsechm varchar(10),
    reqsecrec varchar(10),
    resumeheader varchar(255),
    resumenewwindow varchar(10),
    search1 varchar(255),
    search2 varchar(255),
    search3 varchar(255),
    search4 varchar(255),
    search5 varchar(255),
    search6 varchar(255),
    searchtype varchar(10),
    supervisor varchar(10),
    userid varchar(50),
    username varchar(50)
);

CREATE TABLE logingroup (
    addapp varchar(10),
    addreq varchar(10),
    appapplication varchar(10),
    appcorr varchar(10),
    appdemo varchar(10),
    appdesiredsal varchar(10),
    appeducation varchar(10),
    appeeo varchar(10),
    appemployers varchar(10),
    appforms varchar(10),
    apphistory varchar(10),
    appinvites varchar(10),
    appmisc varchar(10),
    appnotes varchar(10),
    appofferletters varchar(10),
    appreferences varchar(10),
    appreports varchar(10),
    appreportsaap varchar(10),
    appresume varchar(10),
    approuting varchar(10),
    appskills varchar(10),
    appstatuschange varchar(10),
    assignedapps varchar(10),
    assignedreqs varchar(10),
    changereqcode varchar(10),
    copyreq varchar(10),
    createreqforms varchar(max),
    datadictionary varchar(10),
    deleteapp varchar(10),
    deletereq varchar(10),
    employeereferral varchar(10),
    exportappdata varchar(10),
    exportreqdata varchar(10),
    groupname varchar(50),
    helpabout varchar(10),
    helpcentral varchar(10),
    helpfeedback varchar(10),
    helpmanuals varchar(10),
    helpnewsletters varchar(10),
    helpodt varchar(10),
    helpts varchar(10),
    importapp varchar(10),
    mainreq varchar(10),
    militaryhistory varchar(10),
    printapp varchar(10),
    reqapprovals varchar(10),
    reqchangestatus varchar(10),
    reqcosts varchar(10),
    reqedu varchar(10),
    reqforms varchar(10),
    reqhistory varchar(10),
    reqjd varchar(10),
    reqmisc varchar(10),
    reqnotes varchar(10),
    reqquestions varchar(10),
    reqreports varchar(10),
    reqsalrange varchar(10),
    reqsg varchar(10),
    reqskills varchar(10),
    rrdash varchar(10),
    rrdesign varchar(10),
    rrview varchar(10),
    securityclearance varchar(10),
    todo varchar(10)
);

CREATE TABLE militaryhistory (
    applnum int,
    branch varchar(30),
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    datedischarged datetime,
    dateentered datetime,
    finalrank varchar(30),
    note text,
    reserves varchar(10),
    serialno varchar(30),
    specialty varchar(255)
);

CREATE TABLE offeranswers (
    seq int IDENTITY(1,1) PRIMARY KEY,
    answer text,
    applnum int,
    offerseq int,
    qseq int
);

CREATE TABLE offerletter (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    daterequested datetime,
    expires datetime,
    offernote text,
    offerreq varchar(50),
    requestedby varchar(50),
    startdate datetime,
    startingsal varchar(50)
);

CREATE TABLE offerletterapprovals (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    approvaldate datetime,
    approvalnote text,
    approvalorder int,
    approver varchar(50),
    olseq int,
    requestedby varchar(50),
    response varchar(10)
);

CREATE TABLE offerquestions (
    seq int IDENTITY(1,1) PRIMARY KEY,
    answertype varchar(50),
    ddchoices text,
    qhidden varchar(10),
    qorder int,
    question text
);

CREATE TABLE onboardinganswers (
    seq int IDENTITY(1,1) PRIMARY KEY,
    answer text,
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    qseq int
);

CREATE TABLE onboardingforms (
    seq int IDENTITY(1,1) PRIMARY KEY,
    changedate datetime,
    changedby varchar(50),
    filename varchar(255),
    form image,
    forminstructions text,
    instructions text,
    title varchar(255)
);

CREATE TABLE onboardingquestions (
    seq int IDENTITY(1,1) PRIMARY KEY,
    fieldname varchar(50),
    questiontype varchar(50)
);

CREATE TABLE prevemp (
    address1 varchar(100),
    address2 varchar(100),
    applnum int,
    beginsalary varchar(50),
    businesstype varchar(50),
    cancontact varchar(10),
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    employer varchar(50),
    fromdate varchar(50),
    jobtitle varchar(50),
    leavereason varchar(255),
    note text,
    per varchar(5),
    phone varchar(25),
    responsibilities text,
    salary varchar(50),
    supervisor varchar(50),
    todate varchar(50)
);

CREATE TABLE recentitems (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    itemtype varchar(10),
    reqcode varchar(50),
    userid varchar(50)
);

CREATE TABLE reqapproval (
    seq int IDENTITY(1,1) PRIMARY KEY,
    additionalinfo text,
    approvaldate datetime,
    approvalname varchar(50),
    approvalorder int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    code varchar(50),
    done varchar(10)
);

CREATE TABLE reqcodeschemes (
    seq int IDENTITY(1,1) PRIMARY KEY,
    lastnumber int,
    reqscheme varchar(50)
);

CREATE TABLE reqcosts (
    amount money,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    code varchar(50),
    comment varchar(250),
    costdate datetime,
    costitem varchar(50)
);

CREATE TABLE reqequestboards (
    boardid varchar(50),
    code varchar(50),
    dateremoved datetime
);

CREATE TABLE reqexport (
    seq int IDENTITY(1,1) PRIMARY KEY,
    code varchar(50),
    jobboard varchar(50)
);

CREATE TABLE reqhistory (
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    code varchar(50),
    histdate datetime,
    histtype text,
    prettyhistory text
);

CREATE TABLE reqnote (
    seq int IDENTITY(1,1) PRIMARY KEY,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    code varchar(50),
    followup datetime,
    note text,
    notedate datetime,
    notetype varchar(50),
    recruiter varchar(30)
);

CREATE TABLE reqquestions (
    seq int IDENTITY(1,1) PRIMARY KEY,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    code varchar(50),
    groupname varchar(50),
    ispublic varchar(10),
    isrequired varchar(10),
    qorder int,
    qseq int,
    question text
);

CREATE TABLE reqquestionsgeneral (
    seq int IDENTITY(1,1) PRIMARY KEY,
    answertype varchar(50),
    question text
);

CREATE TABLE reqquestionsgeneraldd (
    seq int IDENTITY(1,1) PRIMARY KEY,
    acceptable varchar(10),
    ddchoice varchar(255),
    qseq int
);

CREATE TABLE requisition (
    applytourl varchar(255),
    apptemplate varchar(50),
    autopost varchar(10),
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    closedate datetime,
    code varchar(30),
    createdate datetime,
    createdby varchar(50),
    createtime varchar(20),
    dateneeded varchar(50),
    descr varchar(250),
    direct varchar(10),
    eeo varchar(50),
    employeereplacing varchar(50),
    exempt varchar(10),
    fbdate datetime,
    filledby varchar(50),
    fromsalary varchar(50),
    ftpt varchar(50),
    functionaltitle varchar(50),
    hotjob varchar(10),
    jobdesc text,
    jobdescpublic text,
    jobtype varchar(50),
    ksa text,
    misc1 varchar(255),
    misc2 varchar(255),
    misc3 varchar(255),
    misc4 varchar(255),
    misc5 varchar(255),
    misc6 varchar(255),
    misc7 varchar(255),
    misc8 varchar(255),
    misc9 varchar(255),
    misc10 varchar(255),
    misc11 varchar(255),
    misc12 varchar(255),
    misc13 varchar(255),
    misc14 varchar(255),
    misc15 varchar(255),
    misc16 varchar(255),
    misc17 varchar(255),
    misc18 varchar(255),
    misc19 varchar(255),
    misc20 varchar(255),
    misctext1 text,
    misctext2 text,
    olevel1 varchar(50),
    olevel2 varchar(50),
    olevel3 varchar(50),
    olevel4 varchar(50),
    olevel5 varchar(50),
    opendate datetime,
    openings int,
    otherdesc text,
    postdate datetime,
    posted varchar(10),
    postexternal datetime,
    postinternaluntil datetime,
    postuntil datetime,
    realopenings int,
    recruiter varchar(50),
    salarygrade varchar(50),
    skiprec varchar(10),
    skiprecruiter varchar(10),
    status varchar(50),
    statusdate datetime,
    statusreason varchar(50),
    supervisor varchar(50),
    templateused varchar(50),
    tosalary varchar(50),
    whyopen varchar(50),
    wizcomplete varchar(10),
    zipcode varchar(50)
);

CREATE TABLE routing (
    seq int IDENTITY(1,1) PRIMARY KEY,
    applnum int,
    code varchar(50),
    comments text,
    returndate datetime,
    routedate datetime,
    routedby varchar(50),
    routeto varchar(255)
);

CREATE TABLE securityclearance (
    active varchar(10),
    agency varchar(50),
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    clearancetype varchar(50),
    dateattained datetime,
    dateexpires datetime,
    investigationdate datetime,
    investigationtype varchar(50),
    note text
);

-- one row of system settings (captions, misc field types, mail server, requisition numbering)
CREATE TABLE setup (
    amisc1caption varchar(255),
    amisc1type varchar(10),
    amisc2caption varchar(255),
    amisc2type varchar(10),
    amisc3caption varchar(255),
    amisc3type varchar(10),
    amisc4caption varchar(255),
    amisc4type varchar(10),
    amisc5caption varchar(255),
    amisc5type varchar(10),
    amisc6caption varchar(255),
    amisc6type varchar(10),
    amisc7caption varchar(255),
    amisc7type varchar(10),
    amisc8caption varchar(255),
    amisc8type varchar(10),
    amisc9caption varchar(255),
    amisc9type varchar(10),
    amisc10caption varchar(255),
    amisc10type varchar(10),
    amisc11caption varchar(255),
    amisc11type varchar(10),
    amisc12caption varchar(255),
    amisc12type varchar(10),
    amisc13caption varchar(255),
    amisc13type varchar(10),
    amisc14caption varchar(255),
    amisc14type varchar(10),
    amisc15caption varchar(255),
    amisc15type varchar(10),
    amisc16caption varchar(255),
    amisc16type varchar(10),
    amisc17caption varchar(255),
    amisc17type varchar(10),
    amisc18caption varchar(255),
    amisc18type varchar(10),
    amisc19caption varchar(255),
    amisc19type varchar(10),
    amisc20caption varchar(255),
    amisc20type varchar(10),
    companyname varchar(255),
    crlink varchar(255),
    dupchecktype varchar(10),
    fromemail varchar(255),
    ofccprs varchar(max),
    org1 varchar(255),
    org2 varchar(255),
    org3 varchar(255),
    org4 varchar(255),
    org5 varchar(255),
    reqautonumberlast int,
    reqautonumberpad int,
    reqautonumberscheme varchar(255),
    reqautonumbertruncate int,
    reqsupervisorcaption varchar(255),
    rmisc1caption varchar(255),
    rmisc1type varchar(10),
    rmisc2caption varchar(255),
    rmisc2type varchar(10),
    rmisc3caption varchar(255),
    rmisc3type varchar(10),
    rmisc4caption varchar(255),
    rmisc4type varchar(10),
    rmisc5caption varchar(255),
    rmisc5type varchar(10),
    rmisc6caption varchar(255),
    rmisc6type varchar(10),
    rmisc7caption varchar(255),
    rmisc7type varchar(10),
    rmisc8caption varchar(255),
    rmisc8type varchar(10),
    rmisc9caption varchar(255),
    rmisc9type varchar(10),
    rmisc10caption varchar(255),
    rmisc10type varchar(10),
    rmisc11caption varchar(255),
    rmisc11type varchar(10),
    rmisc12caption varchar(255),
    rmisc12type varchar(10),
    rmisc13caption varchar(255),
    rmisc13type varchar(10),
    rmisc14caption varchar(255),
    rmisc14type varchar(10),
    rmisc15caption varchar(255),
    rmisc15type varchar(10),
    rmisc16caption varchar(255),
    rmisc16type varchar(10),
    rmisc17caption varchar(255),
    rmisc17type varchar(10),
    rmisc18caption varchar(255),
    rmisc18type varchar(10),
    rmisc19caption varchar(255),
    rmisc19type varchar(10),
    rmisc20caption varchar(255),
    rmisc20type varchar(10),
    smtppassword varchar(255),
    smtpport int,
    smtpserver varchar(255),
    smtpssl varchar(10),
    smtpuserid varchar(255),
    zipcodekey varchar(255)
);

CREATE TABLE setupabra (
    abradsn varchar(255),
    abraversion varchar(255),
    adjustsenioritydate varchar(10),
    advancedsql varchar(10),
    capall varchar(10),
    enabled varchar(10),
    incbenefits varchar(10),
    incdeductions varchar(10),
    incearnings varchar(10),
    inctaxes varchar(10),
    orglevel1 varchar(255),
    orglevel1req varchar(10),
    orglevel2 varchar(255),
    orglevel2req varchar(10),
    orglevel3 varchar(255),
    orglevel3req varchar(10),
    orglevel4 varchar(255),
    orglevel4req varchar(10),
    orglevel5 varchar(255),
    orglevel5req varchar(10),
    p_jmisc1 varchar(255),
    p_jmisc2 varchar(255),
    p_jmisc3 varchar(255),
    p_jmisc4 varchar(255),
    p_misc1 varchar(255),
    p_misc2 varchar(255),
    p_misc3 varchar(255),
    p_misc4 varchar(255),
    payroll varchar(255),
    requirebirthdate varchar(10),
    requiremaritalstatus varchar(10),
    showeeoinfo varchar(10),
    sqldbase varchar(255),
    sqlpassword varchar(255),
    sqlserver varchar(255),
    sqluserid varchar(255),
    supervisors varchar(255),
    usei9default varchar(10),
    usepayfreqdefault varchar(10),
    webapiauth varchar(255),
    webapiurl varchar(255)
);

CREATE TABLE setupaccesspi (
    enabled varchar(10)
);

CREATE TABLE setupadp (
    enabled varchar(10)
);

CREATE TABLE setupattachments (
    seq int IDENTITY(1,1) PRIMARY KEY,
    filename varchar(255)
);

CREATE TABLE setupbroadbean (
    enabled varchar(10)
);

CREATE TABLE setupcareerbuilder (
    careerbuilderenabled varchar(10)
);

CREATE TABLE setupcareers (
    sspwdscheme varchar(255)
);

CREATE TABLE setupcreatereqform (
    reqautonumberlast int,
    reqautonumberpad int,
    reqautonumberscheme varchar(255),
    reqautonumbertruncate int,
    template varchar(50)
);

CREATE TABLE setupdice (
    diceenabled varchar(10)
);

CREATE TABLE setupebi (
    enabled varchar(10)
);

CREATE TABLE setupempref (
    enabled varchar(10)
);

CREATE TABLE setupequest (
    enabled varchar(10),
    posturl varchar(255),
    returnurldelete varchar(255)
);

CREATE TABLE setupfacebook (
    enabled varchar(10)
);

CREATE TABLE setupha (
    haenabled varchar(10),
    sovrencode varchar(max),
    sovrenkey varchar(max)
);

CREATE TABLE setuphj (
    hjenabled varchar(10)
);

CREATE TABLE setuphroffice (
    enabled varchar(10)
);

CREATE TABLE setuphrxml (
    enabled varchar(10)
);

CREATE TABLE setupinfolink (
    companyid varchar(255),
    partnerid varchar(255),
    password varchar(255),
    userid varchar(50)
);

CREATE TABLE setuplinkedin (
    enabled varchar(10)
);

CREATE TABLE setupmip (
    enabled varchar(10)
);

CREATE TABLE setupmonster (
    monsterenabled varchar(10)
);

CREATE TABLE setupnhp (
    enabled varchar(10)
);

CREATE TABLE setupselfservice (
    availattach varchar(10),
    availattachemp varchar(10),
    availeducation varchar(10),
    availeducationemp varchar(10),
    availmilitary varchar(10),
    availmilitaryemp varchar(10),
    availnp varchar(10),
    availnpemp varchar(10),
    availpersonalinfo varchar(10),
    availpersonalinfoemp varchar(10),
    availprevemp varchar(10),
    availprevempemp varchar(10),
    availreferences varchar(10),
    availreferencesemp varchar(10),
    availsecurityclearance varchar(10),
    availsecurityclearanceemp varchar(10),
    availskills varchar(10),
    availskillsemp varchar(10),
    contactinfo varchar(10),
    contactinfoemp varchar(10),
    onboardingdisclosure text
);

CREATE TABLE setupselfservice2 (
    templatename varchar(50)
);

CREATE TABLE setupselfservicecaptions (
    caption varchar(255),
    fieldname varchar(50),
    required varchar(10),
    setuppage varchar(50)
);

-- one row; installcode is also added by ALTER TABLE when a lookup fails
CREATE TABLE setupsystem (
    armisc1 varchar(255),
    armisc1type varchar(10),
    armisc2 varchar(255),
    armisc2type varchar(10),
    armisc3 varchar(255),
    armisc3type varchar(10),
    armisc4 varchar(255),
    armisc4type varchar(10),
    armisc5 varchar(255),
    armisc5type varchar(10),
    armisc6 varchar(255),
    armisc6type varchar(10),
    armisc7 varchar(255),
    armisc7type varchar(10),
    armisc8 varchar(255),
    armisc8type varchar(10),
    armisc9 varchar(255),
    armisc9type varchar(10),
    armisc10 varchar(255),
    armisc10type varchar(10),
    emailappstatus text,
    emailappstatussubject varchar(255),
    emailolapproval text,
    emailolapprovalsubject varchar(255),
    emailreqapproval text,
    emailreqapprovalsubject varchar(255),
    emailreqrecstatus text,
    emailreqrecstatussubject varchar(255),
    emailreqstatus text,
    emailreqstatussubject varchar(255),
    emailrouting text,
    emailroutingsubject varchar(255),
    installcode text,
    reqprintpage varchar(255)
);

CREATE TABLE setuptalentfilter (
    enabled varchar(10)
);

CREATE TABLE setupubs (
    enabled varchar(10)
);

CREATE TABLE setupvendorportal (
    enabled varchar(10)
);

CREATE TABLE setupvision (
    enabled varchar(10)
);

CREATE TABLE setupvisioncustom (
    crfield varchar(255),
    visionname varchar(255)
);

CREATE TABLE skills (
    applnum int,
    changedate datetime,
    changedby varchar(50),
    changetime varchar(20),
    comment text,
    skill varchar(50),
    years float
);

CREATE TABLE standardcorrtemplates (
    attachments varchar(max),
    emailsubject varchar(255),
    emailtext text,
    emailtype varchar(50)
);

CREATE TABLE talentfilterusers (
    cruser varchar(50)
);
