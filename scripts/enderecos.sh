# Points every outside address the code names at the stand-ins on this machine (see README).
export JRSERVIDOR_URL=http://127.0.0.1:9810
export SEFAZ_URL=http://127.0.0.1:9820
export NFSE_URL=http://127.0.0.1:9830
export DRIVE_URL=http://127.0.0.1:9840
