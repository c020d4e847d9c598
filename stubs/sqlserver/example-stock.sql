-- Second step of the README's example server: the --init session moves to Stock, so that
-- src/Schema.sql given next makes the program's tables there too (-TRAN reads #CM673 in each
-- database it backs up).
USE Stock
GO
