"[program]=Sample Program"
"[file]=http://127.0.0.1:8080/Sample.ex_=Sample.exe"
"[file]=http://127.0.0.1:8080/Notes.tx_=Notes.txt"
