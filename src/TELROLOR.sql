create table txndata (
  rno integer primary key autoincrement,
  MerchantID text, OPDate text, TradeDate text, TradeTime text, StoreID text, POSID text,
  TradeType text, TxnNo text, RTxnNO text, TradeAmt numeric, DebitAmt numeric, RedeemAmt numeric,
  Remark text, SendFlag text, SendDate text, SendFile text
);
