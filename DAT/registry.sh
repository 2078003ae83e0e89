# Registry keys the program reads with GetSetting, seeded by scripts/prepare.sh: reg APP SECTION KEY VALUE
# FTP host of the day-end upload: the local vsftpd (scripts/vsftpd.conf)
reg BKSENDBHQ FTP FtpHostIP "127.0.0.1:2121"
reg BKSENDBHQ FTP FtpUserName ap7ftp
reg BKSENDBHQ FTP FtpPassword ap7ftp
reg BKSENDBHQ FTP SendDir upload
reg BKSENDBHQ FTP GetDir download
reg BK3 BKSendBHQ chkPassiveMode Y
reg BK3 BKSendBHQ chkAutoSilentSend Y
reg SYS ID UserID admin
# Slip printers (fmQryOrder, frmTM88): order slips as ESC/POS to the receipt printer stand-in,
# kitchen lists through the VSPrinter stand-in into run/print
reg AP7 KP OrderPrinter ORDER1
reg AP7 KP PrintOrderESC Y
reg AP7 KP OK_Printer KITCHEN1
# Bill printer (補印帳單, frmTM88.PrintCheckS1): bills through the VSPrinter stand-in into run/print
reg AP7 KP BillPrinter BILL1
# Card terminal (fmEDC): the type the day-end settles, and the DIRECT terminal on COM3 (AP7_COM3):
# a 144-character request with the 12-digit amount at 34 (ProcCardPay, and the stand-in EDCTerm)
reg AP7 IP EDC_Type 台新400
reg AP7 EDC Port COM3
reg AP7 EDC PortSetting 7E1
reg AP7 EDC EDCAmountPos 34
reg AP7 EDC EDCAmountLen 12
# Invoices: the invoice folder of InvPost.exe, run/InvE (scripts/standins.sh lays it out; an absolute
# path, as System.IO.File.Delete, which the code calls on it, maps no drive letter), and the e-invoice
# printer (T70E2 on the receipt-printer stand-in). BK3\SYS\InvE=Y turns e-invoices on.
reg BK3 IP InvE_Dir "$RUN/InvE"
reg BK3 IP InvPrintType T70E2
reg BK3 IP InvPrintPort "127.0.0.1:9100"
